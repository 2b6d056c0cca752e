// Stand-in for the Excel interop assembly (Microsoft.Office.Interop.Excel): the open workbooks, one
// workbook (its file, custom properties and flags) and its window. SaveAs as xlOpenXMLWorkbook writes
// an .xlsx of a .csv's cells; a fixed-format (PDF) export, which needs a renderer, refuses.
using System;
using System.Runtime.InteropServices;
using Microsoft.Office.Core;
using Microsoft.Office.Interop;

namespace Microsoft.Office.Interop.Excel
{
    public class Workbooks
    {
        private readonly Application _application;
        internal readonly OpenItems<Workbook> Items = new OpenItems<Workbook>();

        internal Workbooks(Application application)
        {
            _application = application;
        }

        public int Count
        {
            get { return Items.Count; }
        }

        public Workbook Open(string Filename, [Optional] object UpdateLinks, [Optional] object ReadOnly, [Optional] object Format,
            [Optional] object Password, [Optional] object WriteResPassword, [Optional] object IgnoreReadOnlyRecommended,
            [Optional] object Origin, [Optional] object Delimiter, [Optional] object Editable, [Optional] object Notify,
            [Optional] object Converter, [Optional] object AddToMru, [Optional] object Local, [Optional] object CorruptLoad)
        {
            OfficeFile file = OfficeFile.Open(Filename);
            bool readOnly = file.ReadOnlyOnDisk || (OfficeFile.IsGiven(ReadOnly) && Convert.ToBoolean(ReadOnly));
            return Items.Add(new Workbook(_application, file, readOnly));
        }
    }

    public interface _Workbook
    {
        void Close([Optional] object SaveChanges, [Optional] object Filename, [Optional] object RouteWorkbook);

        void ExportAsFixedFormat(XlFixedFormatType Type, [Optional] object Filename, [Optional] object Quality,
            [Optional] object IncludeDocProperties, [Optional] object IgnorePrintAreas, [Optional] object From,
            [Optional] object To, [Optional] object OpenAfterPublish, [Optional] object FixedFormatExtClassPtr);
    }

    public class Workbook : _Workbook
    {
        private readonly Application _application;
        private readonly OfficeFile _file;
        private readonly DocumentProperties _customProperties = new DocumentProperties();

        internal Workbook(Application application, OfficeFile file, bool readOnly)
        {
            _application = application;
            _file = file;
            ReadOnly = readOnly;
            Window = new Window(application);
        }

        internal Window Window { get; private set; }

        public string FullName
        {
            get { return _file.FullName; }
        }

        public object CustomDocumentProperties
        {
            get { return _customProperties; }
        }

        public bool ReadOnly { get; private set; }

        public bool ReadOnlyRecommended { get; set; }

        public bool Final { get; set; }

        public bool Saved { get; set; } = true;

        public void Activate()
        {
            _application.Workbooks.Items.Activate(this);
        }

        public void Save()
        {
            _file.Save();
            Saved = true;
        }

        public void SaveAs([Optional] object Filename, [Optional] object FileFormat, [Optional] object Password,
            [Optional] object WriteResPassword, [Optional] object ReadOnlyRecommended, [Optional] object CreateBackup,
            [Optional] XlSaveAsAccessMode AccessMode, [Optional] object ConflictResolution,
            [Optional] object AddToMru, [Optional] object TextCodepage, [Optional] object TextVisualLayout, [Optional] object Local)
        {
            if (!OfficeFile.IsGiven(Filename))
            {
                Save();
                return;
            }
            _file.SaveAs(Filename, OfficeFile.IsGiven(FileFormat) ? SaveFormat(Convert.ToInt32(FileFormat)) : null);
            if (OfficeFile.IsGiven(ReadOnlyRecommended))
                this.ReadOnlyRecommended = Convert.ToBoolean(ReadOnlyRecommended);
            ReadOnly = false;
            Saved = true;
        }

        private static string SaveFormat(int fileFormat)
        {
            if (fileFormat == (int)XlFileFormat.xlOpenXMLWorkbook)
                return OfficeFormats.Xlsx;
            throw new COMException("The stand-in saves a workbook only as an .xlsx (xlOpenXMLWorkbook), not in file format " + fileFormat + ".");
        }

        public void SaveAs2([Optional] object FileName, [Optional] object FileFormat, [Optional] object Password,
            [Optional] object WriteResPassword, [Optional] object ReadOnlyRecommended, [Optional] object CreateBackup,
            [Optional] XlSaveAsAccessMode AccessMode, [Optional] object ConflictResolution,
            [Optional] object AddToMru, [Optional] object TextCodepage, [Optional] object TextVisualLayout, [Optional] object Local)
        {
            SaveAs(FileName, FileFormat, Password, WriteResPassword, ReadOnlyRecommended, CreateBackup, AccessMode,
                ConflictResolution, AddToMru, TextCodepage, TextVisualLayout, Local);
        }

        /// <summary>Refuses: a PDF export needs a renderer that the stand-in lacks.</summary>
        public void ExportAsFixedFormat(XlFixedFormatType Type, [Optional] object Filename, [Optional] object Quality,
            [Optional] object IncludeDocProperties, [Optional] object IgnorePrintAreas, [Optional] object From,
            [Optional] object To, [Optional] object OpenAfterPublish, [Optional] object FixedFormatExtClassPtr)
        {
            OfficeFile.RefuseFixedFormat(Filename);
        }

        /// <summary>Closes the workbook, saving it first when SaveChanges is True (or xlSaveChanges).</summary>
        public void Close([Optional] object SaveChanges, [Optional] object Filename, [Optional] object RouteWorkbook)
        {
            if (OfficeFile.IsGiven(SaveChanges) && (SaveChanges is bool ? (bool)SaveChanges : Convert.ToInt32(SaveChanges) == 1))
            {
                if (OfficeFile.IsGiven(Filename))
                    _file.SaveAs(Filename);
                else
                    _file.Save();
            }
            _application.Workbooks.Items.Remove(this);
        }
    }

    /// <summary>The windows of the open workbooks (one each).</summary>
    public class Windows
    {
        private readonly Application _application;

        internal Windows(Application application)
        {
            _application = application;
        }

        public int Count
        {
            get { return _application.Workbooks.Count; }
        }
    }

    public class Window
    {
        internal Window(Application application)
        {
            Application = application;
        }

        public Application Application { get; private set; }

        /// <summary>The sheet shown in the window; the stand-in keeps no sheets.</summary>
        public object ActiveSheet
        {
            get { return null; }
        }
    }
}
