// Stand-in for the Office shared library (Microsoft.Office.Core, office.dll): the enums the callers name.
namespace Microsoft.Office.Core
{
    public enum MsoTriState
    {
        msoTrue = -1,
        msoFalse = 0,
        msoTriStateMixed = -2
    }

    public enum MsoDocProperties
    {
        msoPropertyTypeString = 4
    }

    public enum RibbonControlSize
    {
        RibbonControlSizeLarge = 1
    }
}
