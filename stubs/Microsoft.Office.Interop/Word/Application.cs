// Stand-in for the Word interop assembly (Microsoft.Office.Interop.Word): the word processor as a plain
// host program. It keeps its open documents and their windows; documents are read from and written to
// paths as plain files (no document engine), and it holds no macros.
using System;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Word
{
    public interface _Application
    {
        void Quit([Optional] ref object SaveChanges, [Optional] ref object OriginalFormat, [Optional] ref object RouteDocument);

        Document CompareDocuments(Document OriginalDocument, Document RevisedDocument,
            WdCompareDestination Destination = WdCompareDestination.wdCompareDestinationNew,
            WdGranularity Granularity = WdGranularity.wdGranularityWordLevel,
            bool CompareFormatting = true, bool CompareCaseChanges = true, bool CompareWhitespace = true,
            bool CompareTables = true, bool CompareHeaders = true, bool CompareFootnotes = true,
            bool CompareTextboxes = true, bool CompareFields = true, bool CompareComments = true,
            bool CompareMoves = true, string RevisedAuthor = "", bool IgnoreAllComparisonWarnings = false);
    }

    [ProgId("Word.Application")]
    public class Application : _Application
    {
        public Application()
        {
            Documents = new Documents(this);
            Windows = new Windows(this);
            Options = new Options();
        }

        /// <summary>The object-model version this stand-in follows (major.minor).</summary>
        public string Version
        {
            get { return "16.0"; }
        }

        public bool Visible { get; set; }

        public WdAlertLevel DisplayAlerts { get; set; }

        public Documents Documents { get; private set; }

        public Windows Windows { get; private set; }

        public Options Options { get; private set; }

        public Document ActiveDocument
        {
            get
            {
                Document active = Documents.Items.Active;
                if (active == null)
                    throw new COMException("This command is not available because no document is open.");
                return active;
            }
        }

        public Window ActiveWindow
        {
            get { return ActiveDocument.ActiveWindow; }
        }

        public Selection Selection
        {
            get { return ActiveDocument.Selection; }
        }

        public void Activate()
        {
            Visible = true;
        }

        public void ResetIgnoreAll()
        {
        }

        public object Run(string MacroName)
        {
            throw new COMException("Unable to run the specified macro " + MacroName + ": the macro is not available.");
        }

        public void Quit([Optional] ref object SaveChanges, [Optional] ref object OriginalFormat, [Optional] ref object RouteDocument)
        {
            foreach (Document document in Documents.Items.ToArray())
            {
                object save = SaveChanges;
                document.Close(ref save, ref OriginalFormat, ref RouteDocument);
            }
            Visible = false;
        }

        /// <summary>The comparison goes into a new document holding the revised document's content (there is no engine to mark the changes).</summary>
        public Document CompareDocuments(Document OriginalDocument, Document RevisedDocument,
            WdCompareDestination Destination = WdCompareDestination.wdCompareDestinationNew,
            WdGranularity Granularity = WdGranularity.wdGranularityWordLevel,
            bool CompareFormatting = true, bool CompareCaseChanges = true, bool CompareWhitespace = true,
            bool CompareTables = true, bool CompareHeaders = true, bool CompareFootnotes = true,
            bool CompareTextboxes = true, bool CompareFields = true, bool CompareComments = true,
            bool CompareMoves = true, string RevisedAuthor = "", bool IgnoreAllComparisonWarnings = false)
        {
            if (OriginalDocument == null || RevisedDocument == null)
                throw new COMException("Both documents must be open to compare them.");
            return Documents.Items.Add(new Document(this, RevisedDocument.File.Copy(), false));
        }
    }
}
