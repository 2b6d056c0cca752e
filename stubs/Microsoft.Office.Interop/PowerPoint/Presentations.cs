// Stand-in for the PowerPoint interop assembly (Microsoft.Office.Interop.PowerPoint): the open
// presentations, one presentation (its file, custom properties and flags), its window and print options.
// A fixed-format (PDF) export, which needs a renderer, refuses.
using System;
using System.Runtime.InteropServices;
using Microsoft.Office.Core;
using Microsoft.Office.Interop;

namespace Microsoft.Office.Interop.PowerPoint
{
    public class Presentations
    {
        private readonly Application _application;
        internal readonly OpenItems<Presentation> Items = new OpenItems<Presentation>();

        internal Presentations(Application application)
        {
            _application = application;
        }

        public Presentation Open(string FileName, MsoTriState ReadOnly = MsoTriState.msoFalse, MsoTriState Untitled = MsoTriState.msoFalse,
            MsoTriState WithWindow = MsoTriState.msoTrue)
        {
            OfficeFile file = OfficeFile.Open(FileName);
            bool readOnly = file.ReadOnlyOnDisk || ReadOnly == MsoTriState.msoTrue;
            return Items.Add(new Presentation(_application, file, readOnly, WithWindow == MsoTriState.msoTrue));
        }
    }

    public interface _Presentation
    {
        void ExportAsFixedFormat(string Path, PpFixedFormatType FixedFormatType,
            PpFixedFormatIntent Intent, MsoTriState FrameSlides = MsoTriState.msoFalse,
            PpPrintHandoutOrder HandoutOrder = PpPrintHandoutOrder.ppPrintHandoutVerticalFirst,
            PpPrintOutputType OutputType = PpPrintOutputType.ppPrintOutputSlides, MsoTriState PrintHiddenSlides = MsoTriState.msoFalse,
            object PrintRange = null, PpPrintRangeType RangeType = PpPrintRangeType.ppPrintAll, string SlideShowName = "",
            bool IncludeDocProperties = false, bool KeepIRMSettings = true, bool DocStructureTags = true,
            bool BitmapMissingFonts = true, bool UseISO19005_1 = false, object ExternalExporter = null);

        void Close();
    }

    public class Presentation : _Presentation
    {
        private readonly Application _application;
        private readonly OfficeFile _file;
        private readonly DocumentProperties _customProperties = new DocumentProperties();

        internal Presentation(Application application, OfficeFile file, bool readOnly, bool withWindow)
        {
            _application = application;
            _file = file;
            ReadOnly = readOnly ? MsoTriState.msoTrue : MsoTriState.msoFalse;
            Window = withWindow ? new DocumentWindow(this) : null;
            PrintOptions = new PrintOptions();
        }

        internal DocumentWindow Window { get; private set; }

        public string FullName
        {
            get { return _file.FullName; }
        }

        public object CustomDocumentProperties
        {
            get { return _customProperties; }
        }

        public MsoTriState ReadOnly { get; private set; }

        public MsoTriState Saved { get; set; } = MsoTriState.msoTrue;

        public PrintOptions PrintOptions { get; private set; }

        public void Save()
        {
            _file.Save();
            Saved = MsoTriState.msoTrue;
        }

        public void SaveAs(string FileName, PpSaveAsFileType FileFormat = PpSaveAsFileType.ppSaveAsDefault,
            MsoTriState EmbedTrueTypeFonts = MsoTriState.msoTriStateMixed)
        {
            _file.SaveAs(FileName);
            ReadOnly = MsoTriState.msoFalse;
            Saved = MsoTriState.msoTrue;
        }

        /// <summary>Refuses: a PDF export needs a renderer that the stand-in lacks.</summary>
        public void ExportAsFixedFormat(string Path, PpFixedFormatType FixedFormatType,
            PpFixedFormatIntent Intent, MsoTriState FrameSlides = MsoTriState.msoFalse,
            PpPrintHandoutOrder HandoutOrder = PpPrintHandoutOrder.ppPrintHandoutVerticalFirst,
            PpPrintOutputType OutputType = PpPrintOutputType.ppPrintOutputSlides, MsoTriState PrintHiddenSlides = MsoTriState.msoFalse,
            object PrintRange = null, PpPrintRangeType RangeType = PpPrintRangeType.ppPrintAll, string SlideShowName = "",
            bool IncludeDocProperties = false, bool KeepIRMSettings = true, bool DocStructureTags = true,
            bool BitmapMissingFonts = true, bool UseISO19005_1 = false, object ExternalExporter = null)
        {
            OfficeFile.RefuseFixedFormat(Path);
        }

        /// <summary>Prints to PrintOptions.ActivePrinter; the stand-in host has no printers.</summary>
        public void PrintOut()
        {
            throw new COMException("Presentation.PrintOut : the printer " + PrintOptions.ActivePrinter + " is not available.");
        }

        public void Close()
        {
            _application.Presentations.Items.Remove(this);
        }
    }

    public class DocumentWindow
    {
        private readonly Presentation _presentation;

        internal DocumentWindow(Presentation presentation)
        {
            _presentation = presentation;
        }

        /// <summary>Closes the window and with it the presentation.</summary>
        public void Close()
        {
            _presentation.Close();
        }
    }

    public class PrintOptions
    {
        public string ActivePrinter { get; set; } = string.Empty;

        public MsoTriState PrintInBackground { get; set; } = MsoTriState.msoTrue;
    }
}
