// Stand-in for the Excel interop assembly (Microsoft.Office.Interop.Excel): the enums and members the callers name.
namespace Microsoft.Office.Interop.Excel
{
    public enum XlCorruptLoad
    {
        xlRepairFile = 1
    }

    public enum XlFileFormat
    {
        xlOpenXMLWorkbook = 51
    }

    public enum XlSaveAsAccessMode
    {
        xlNoChange = 1
    }

    public enum XlSaveAction
    {
        xlDoNotSaveChanges = 2
    }

    public enum XlFixedFormatType
    {
        xlTypePDF = 0
    }
}
