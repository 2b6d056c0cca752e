// Stand-in for the Outlook interop assembly (Microsoft.Office.Interop.Outlook): the mail program as a
// plain host program with no mail store or server. It opens message files from a path and saves them
// to a path as plain files (no message engine), and loads no COM add-ins.
using System.Collections.Generic;
using System.Runtime.InteropServices;
using Microsoft.Office.Core;
using Microsoft.Office.Interop;

namespace Microsoft.Office.Interop.Outlook
{
    [ProgId("Outlook.Application")]
    public class Application
    {
        public Application()
        {
            Session = new NameSpace();
            COMAddIns = new COMAddIns();
        }

        public NameSpace Session { get; private set; }

        public COMAddIns COMAddIns { get; private set; }

        public void Quit()
        {
        }
    }

    public class NameSpace
    {
        /// <summary>Opens a message file (.msg) from a path as an item.</summary>
        public object OpenSharedItem(string Path)
        {
            return new MailItem(OfficeFile.Open(Path));
        }
    }

    public interface _MailItem
    {
        void SaveAs(string Path, [Optional] object Type);

        void Close(OlInspectorClose SaveMode);
    }

    public class MailItem : _MailItem
    {
        private readonly OfficeFile _file;

        internal MailItem(OfficeFile file)
        {
            _file = file;
        }

        /// <summary>Writes the item to Path (no engine converts it to the type asked for).</summary>
        public void SaveAs(string Path, [Optional] object Type)
        {
            _file.WriteTo(Path);
        }

        public void Close(OlInspectorClose SaveMode)
        {
        }
    }

    /// <summary>Named MAPI properties of an item, kept by their schema name.</summary>
    public class PropertyAccessor
    {
        private readonly Dictionary<string, object> _values = new Dictionary<string, object>();

        public void SetProperty(string SchemaName, object Value)
        {
            _values[SchemaName] = Value;
        }
    }
}
