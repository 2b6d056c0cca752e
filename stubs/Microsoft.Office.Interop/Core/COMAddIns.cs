// Stand-in for the Office shared library (Microsoft.Office.Core): the COM add-ins loaded into a host
// application. The stand-in hosts load no add-ins, so looking one up fails as it does in a host
// where the add-in is not installed.
using System;

namespace Microsoft.Office.Core
{
    public class COMAddIns
    {
        public COMAddIn Item(ref object Index)
        {
            throw new ArgumentException("No COM add-in " + Convert.ToString(Index) + " is loaded in this host.");
        }
    }

    public class COMAddIn
    {
        public object Object { get; set; }
    }
}
