// Stand-in for the Word interop assembly (Microsoft.Office.Interop.Word): the enums and members the callers name.
namespace Microsoft.Office.Interop.Word
{
    public enum WdSaveOptions
    {
        wdDoNotSaveChanges = 0
    }

    public enum WdSaveFormat
    {
        wdFormatText = 2,
        wdFormatDocumentDefault = 16
    }

    public enum WdExportFormat
    {
        wdExportFormatPDF = 17
    }

    public enum WdExportOptimizeFor
    {
        wdExportOptimizeForPrint = 0
    }

    public enum WdExportRange
    {
        wdExportAllDocument = 0
    }

    public enum WdExportItem
    {
        wdExportDocumentContent = 0,
        wdExportDocumentWithMarkup = 7
    }

    public enum WdExportCreateBookmarks
    {
        wdExportCreateNoBookmarks = 0
    }

    public enum WdCompatibilityMode
    {
        wdCurrent = 65535
    }

    public enum WdStoryType
    {
        wdMainTextStory = 1
    }

    public enum WdCompareDestination
    {
        wdCompareDestinationNew = 2
    }

    public enum WdGranularity
    {
        wdGranularityWordLevel = 1
    }

    public enum WdShowSourceDocuments
    {
        wdShowSourceDocumentsBoth = 3
    }

    public enum WdAlertLevel
    {
        wdAlertsNone = 0
    }

    public enum WdSpecialPane
    {
        wdPaneNone = 0
    }

    public enum WdViewType
    {
        wdPrintView = 3,
        wdWebView = 6
    }

    public enum WdFieldType
    {
        wdFieldDocProperty = 85
    }
}
