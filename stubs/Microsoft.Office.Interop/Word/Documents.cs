// Stand-in for the Word interop assembly (Microsoft.Office.Interop.Word): the documents open in the word
// processor. Open reads a file from its path; Add makes a new, empty document. The last one opened or
// activated is the active document.
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Word
{
    public class Documents
    {
        private readonly Application _application;
        private readonly List<Document> _items = new List<Document>();

        internal Documents(Application application)
        {
            _application = application;
        }

        public int Count
        {
            get { return _items.Count; }
        }

        internal Document Active
        {
            get { return _items.Count == 0 ? null : _items[_items.Count - 1]; }
        }

        internal Document[] ToArray()
        {
            return _items.ToArray();
        }

        internal Document AddDocument(Document document)
        {
            _items.Add(document);
            return document;
        }

        internal void Activate(Document document)
        {
            if (_items.Remove(document))
                _items.Add(document);
        }

        internal void Remove(Document document)
        {
            _items.Remove(document);
        }

        public Document Open([Optional] ref object FileName, [Optional] ref object ConfirmConversions, [Optional] ref object ReadOnly,
            [Optional] ref object AddToRecentFiles, [Optional] ref object PasswordDocument, [Optional] ref object PasswordTemplate,
            [Optional] ref object Revert, [Optional] ref object WritePasswordDocument, [Optional] ref object WritePasswordTemplate,
            [Optional] ref object Format, [Optional] ref object Encoding, [Optional] ref object Visible, [Optional] ref object OpenAndRepair,
            [Optional] ref object DocumentDirection, [Optional] ref object NoEncodingDialog, [Optional] ref object XMLTransform)
        {
            OfficeFile file = OfficeFile.Open(FileName);
            bool readOnly = OfficeFile.IsGiven(ReadOnly) && Convert.ToBoolean(ReadOnly);
            if ((File.GetAttributes(file.FullName) & FileAttributes.ReadOnly) != 0)
                readOnly = true;
            return AddDocument(new Document(_application, file, readOnly));
        }

        public Document OpenNoRepairDialog([Optional] ref object FileName, [Optional] ref object ConfirmConversions, [Optional] ref object ReadOnly,
            [Optional] ref object AddToRecentFiles, [Optional] ref object PasswordDocument, [Optional] ref object PasswordTemplate,
            [Optional] ref object Revert, [Optional] ref object WritePasswordDocument, [Optional] ref object WritePasswordTemplate,
            [Optional] ref object Format, [Optional] ref object Encoding, [Optional] ref object Visible, [Optional] ref object OpenAndRepair,
            [Optional] ref object DocumentDirection, [Optional] ref object NoEncodingDialog, [Optional] ref object XMLTransform)
        {
            return Open(ref FileName, ref ConfirmConversions, ref ReadOnly, ref AddToRecentFiles, ref PasswordDocument, ref PasswordTemplate,
                ref Revert, ref WritePasswordDocument, ref WritePasswordTemplate, ref Format, ref Encoding, ref Visible, ref OpenAndRepair,
                ref DocumentDirection, ref NoEncodingDialog, ref XMLTransform);
        }

        public Document Add([Optional] ref object Template, [Optional] ref object NewTemplate, [Optional] ref object DocumentType, [Optional] ref object Visible)
        {
            return AddDocument(new Document(_application, OfficeFile.New(), false));
        }
    }
}
