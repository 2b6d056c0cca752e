// Stand-in for the Word interop assembly (Microsoft.Office.Interop.Word): one open document. It keeps
// the file it was opened from (or the text typed into a new one), its custom properties and its window;
// saving writes that content to the path asked for, in the file format asked for (a .docx of its
// paragraphs, or plain text); a fixed-format (PDF) export, which needs a renderer, refuses.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using Microsoft.Office.Core;
using Microsoft.Office.Interop;

namespace Microsoft.Office.Interop.Word
{
    public interface _Document
    {
        void Close([Optional] ref object SaveChanges, [Optional] ref object OriginalFormat, [Optional] ref object RouteDocument);

        void SaveAs([Optional] ref object FileName, [Optional] ref object FileFormat, [Optional] ref object LockComments,
            [Optional] ref object Password, [Optional] ref object AddToRecentFiles, [Optional] ref object WritePassword,
            [Optional] ref object ReadOnlyRecommended, [Optional] ref object EmbedTrueTypeFonts, [Optional] ref object SaveNativePictureFormat,
            [Optional] ref object SaveFormsData, [Optional] ref object SaveAsAOCELetter, [Optional] ref object Encoding,
            [Optional] ref object InsertLineBreaks, [Optional] ref object AllowSubstitutions, [Optional] ref object LineEnding,
            [Optional] ref object AddBiDiMarks);
    }

    public class Document : _Document
    {
        private readonly Application _application;
        private readonly DocumentProperties _customProperties = new DocumentProperties();

        internal Document(Application application, OfficeFile file, bool readOnly)
        {
            _application = application;
            File = file;
            ReadOnly = readOnly;
            ActiveWindow = new Window(application, this);
            Selection = new Selection(this);
            Paragraphs = new Paragraphs(this);
            StoryRanges = new StoryRanges(this);
        }

        internal OfficeFile File { get; private set; }

        /// <summary>The fields in the text, in the order they were added.</summary>
        internal readonly List<Field> FieldList = new List<Field>();

        /// <summary>The path the document was opened from or last saved to; empty for a new one.</summary>
        public string FullName
        {
            get { return File.FullName; }
        }

        internal Window ActiveWindow { get; private set; }

        internal Selection Selection { get; private set; }

        public Paragraphs Paragraphs { get; private set; }

        public StoryRanges StoryRanges { get; private set; }

        public object CustomDocumentProperties
        {
            get { return _customProperties; }
        }

        public bool ReadOnly { get; private set; }

        public bool ReadOnlyRecommended { get; set; }

        public bool Final { get; set; }

        public bool ShowGrammaticalErrors { get; set; } = true;

        public bool ShowSpellingErrors { get; set; } = true;

        public bool SpellingChecked { get; set; }

        public bool GrammarChecked { get; set; }

        internal int CompatibilityMode { get; private set; } = (int)WdCompatibilityMode.wdCurrent;

        public Range Range([Optional] ref object Start, [Optional] ref object End)
        {
            int start = OfficeFile.IsGiven(Start) ? Convert.ToInt32(Start) : 0;
            int end = OfficeFile.IsGiven(End) ? Convert.ToInt32(End) : File.Length;
            return new Range(this, start, end);
        }

        /// <summary>Puts text in place of start..end; the fields after it (but owner) move with the text.</summary>
        internal void ReplaceText(int start, int end, string text, Field owner = null)
        {
            int before = File.Length;
            File.Replace(start, end, text);
            int shift = File.Length - before;
            foreach (Field field in FieldList)
            {
                if (field != owner && field.Start >= end && shift != 0)
                {
                    field.Start += shift;
                    field.End += shift;
                }
            }
        }

        /// <summary>
        /// Shows a field's result in place of the one it shows: for DOCPROPERTY, the custom property's
        /// value. False, with an error text shown, when the code or the property is unknown.
        /// </summary>
        internal bool ShowResult(Field field)
        {
            string[] parts = field.Code.Trim().Split(new[] { ' ' }, 2, StringSplitOptions.RemoveEmptyEntries);
            string result = "Error! Unknown field code.";
            bool known = false;
            if (parts.Length == 2 && string.Equals(parts[0], "DOCPROPERTY", StringComparison.OrdinalIgnoreCase))
            {
                try
                {
                    result = Convert.ToString(_customProperties[parts[1].Trim().Trim('"')].Value);
                    known = true;
                }
                catch (ArgumentException)
                {
                    result = "Error! Unknown document property name.";
                }
            }
            int before = File.Length;
            ReplaceText(field.Start, field.End, result, field);
            field.End += File.Length - before;
            return known;
        }

        public void SetCompatibilityMode(int Mode)
        {
            CompatibilityMode = Mode;
        }

        public void Activate()
        {
            _application.Documents.Items.Activate(this);
        }

        public void Save()
        {
            File.Save();
        }

        public void SaveAs([Optional] ref object FileName, [Optional] ref object FileFormat, [Optional] ref object LockComments,
            [Optional] ref object Password, [Optional] ref object AddToRecentFiles, [Optional] ref object WritePassword,
            [Optional] ref object ReadOnlyRecommended, [Optional] ref object EmbedTrueTypeFonts, [Optional] ref object SaveNativePictureFormat,
            [Optional] ref object SaveFormsData, [Optional] ref object SaveAsAOCELetter, [Optional] ref object Encoding,
            [Optional] ref object InsertLineBreaks, [Optional] ref object AllowSubstitutions, [Optional] ref object LineEnding,
            [Optional] ref object AddBiDiMarks)
        {
            if (!OfficeFile.IsGiven(FileName))
            {
                Save();
                return;
            }
            File.SaveAs(FileName, OfficeFile.IsGiven(FileFormat) ? SaveFormat(Convert.ToInt32(FileFormat)) : null);
            if (OfficeFile.IsGiven(ReadOnlyRecommended))
                this.ReadOnlyRecommended = Convert.ToBoolean(ReadOnlyRecommended);
            ReadOnly = false;
        }

        private static string SaveFormat(int fileFormat)
        {
            if (fileFormat == (int)WdSaveFormat.wdFormatDocumentDefault)
                return OfficeFormats.Docx;
            if (fileFormat == (int)WdSaveFormat.wdFormatText)
                return OfficeFormats.Text;
            throw new COMException("The stand-in saves a document only as a .docx (wdFormatDocumentDefault) or as text (wdFormatText), not in file format " + fileFormat + ".");
        }

        public void SaveAs2([Optional] ref object FileName, [Optional] ref object FileFormat, [Optional] ref object LockComments,
            [Optional] ref object Password, [Optional] ref object AddToRecentFiles, [Optional] ref object WritePassword,
            [Optional] ref object ReadOnlyRecommended, [Optional] ref object EmbedTrueTypeFonts, [Optional] ref object SaveNativePictureFormat,
            [Optional] ref object SaveFormsData, [Optional] ref object SaveAsAOCELetter, [Optional] ref object Encoding,
            [Optional] ref object InsertLineBreaks, [Optional] ref object AllowSubstitutions, [Optional] ref object LineEnding,
            [Optional] ref object AddBiDiMarks, [Optional] ref object CompatibilityMode)
        {
            SaveAs(ref FileName, ref FileFormat, ref LockComments, ref Password, ref AddToRecentFiles, ref WritePassword,
                ref ReadOnlyRecommended, ref EmbedTrueTypeFonts, ref SaveNativePictureFormat, ref SaveFormsData, ref SaveAsAOCELetter,
                ref Encoding, ref InsertLineBreaks, ref AllowSubstitutions, ref LineEnding, ref AddBiDiMarks);
            if (OfficeFile.IsGiven(CompatibilityMode))
                this.CompatibilityMode = Convert.ToInt32(CompatibilityMode);
        }

        /// <summary>Refuses: a PDF export needs a renderer that the stand-in lacks.</summary>
        public void ExportAsFixedFormat(string OutputFileName, WdExportFormat ExportFormat, bool OpenAfterExport = false,
            WdExportOptimizeFor OptimizeFor = WdExportOptimizeFor.wdExportOptimizeForPrint, WdExportRange Range = WdExportRange.wdExportAllDocument,
            int From = 1, int To = 1, WdExportItem Item = WdExportItem.wdExportDocumentContent, bool IncludeDocProps = false,
            bool KeepIRM = true, WdExportCreateBookmarks CreateBookmarks = WdExportCreateBookmarks.wdExportCreateNoBookmarks,
            bool DocStructureTags = true, bool BitmapMissingFonts = true, bool UseISO19005_1 = false)
        {
            OfficeFile.RefuseFixedFormat(OutputFileName);
        }

        /// <summary>Closes the document, saving it first when SaveChanges asks for it (True or wdSaveChanges).</summary>
        public void Close([Optional] ref object SaveChanges, [Optional] ref object OriginalFormat, [Optional] ref object RouteDocument)
        {
            if (OfficeFile.IsGiven(SaveChanges) && AsksToSave(SaveChanges))
                Save();
            _application.Documents.Items.Remove(this);
        }

        internal static bool AsksToSave(object saveChanges)
        {
            if (saveChanges is bool)
                return (bool)saveChanges;
            return Convert.ToInt32(saveChanges) == -1;
        }
    }
}
