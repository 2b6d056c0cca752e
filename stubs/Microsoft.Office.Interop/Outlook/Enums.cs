// Stand-in for the Outlook interop assembly (Microsoft.Office.Interop.Outlook): the enums and members the callers name.
namespace Microsoft.Office.Interop.Outlook
{
    public enum OlSaveAsType
    {
        olRTF = 1
    }

    public enum OlInspectorClose
    {
        olDiscard = 1
    }
}
