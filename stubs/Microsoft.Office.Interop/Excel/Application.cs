// Stand-in for the Excel interop assembly (Microsoft.Office.Interop.Excel): the spreadsheet program as a
// plain host program. It keeps its open workbooks and their windows; workbooks are read from and written
// to paths as plain files (no calculation engine), and it holds no macros.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    [ProgId("Excel.Application")]
    public class Application
    {
        public Application()
        {
            Workbooks = new Workbooks(this);
            Windows = new Windows(this);
        }

        public bool Visible { get; set; }

        public bool DisplayAlerts { get; set; } = true;

        public Workbooks Workbooks { get; private set; }

        public Windows Windows { get; private set; }

        public Workbook ActiveWorkbook
        {
            get { return Workbooks.Items.Active; }
        }

        public Window ActiveWindow
        {
            get { return ActiveWorkbook == null ? null : ActiveWorkbook.Window; }
        }

        /// <summary>Recalculates every formula; the stand-in has no calculation engine, so there is nothing to recalculate.</summary>
        public void CalculateFullRebuild()
        {
        }

        public object Run(object Macro)
        {
            throw new COMException("Cannot run the macro " + Macro + ". The macro may not be available in this workbook.");
        }

        public void Quit()
        {
            foreach (Workbook workbook in Workbooks.Items.ToArray())
                workbook.Close(false);
            Visible = false;
        }
    }
}
