// Stand-in for the Word interop assembly (Microsoft.Office.Interop.Word): the documents open in the word
// processor. Open reads a file from its path; Add makes a new, empty document. The last one opened or
// activated is the active document.
using System;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Word
{
    public class Documents
    {
        private readonly Application _application;
        internal readonly OpenItems<Document> Items = new OpenItems<Document>();

        internal Documents(Application application)
        {
            _application = application;
        }

        public int Count
        {
            get { return Items.Count; }
        }

        public Document Open([Optional] ref object FileName, [Optional] ref object ConfirmConversions, [Optional] ref object ReadOnly,
            [Optional] ref object AddToRecentFiles, [Optional] ref object PasswordDocument, [Optional] ref object PasswordTemplate,
            [Optional] ref object Revert, [Optional] ref object WritePasswordDocument, [Optional] ref object WritePasswordTemplate,
            [Optional] ref object Format, [Optional] ref object Encoding, [Optional] ref object Visible, [Optional] ref object OpenAndRepair,
            [Optional] ref object DocumentDirection, [Optional] ref object NoEncodingDialog, [Optional] ref object XMLTransform)
        {
            OfficeFile file = OfficeFile.Open(FileName);
            bool readOnly = file.ReadOnlyOnDisk || (OfficeFile.IsGiven(ReadOnly) && Convert.ToBoolean(ReadOnly));
            return Items.Add(new Document(_application, file, readOnly));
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
            return Items.Add(new Document(_application, OfficeFile.New(), false));
        }
    }
}
