// Stand-in for the Word interop assembly (Microsoft.Office.Interop.Word): the window of each open
// document, its pane and its view (no screen is drawn; the settings are kept).

namespace Microsoft.Office.Interop.Word
{
    /// <summary>The windows of the open documents (one each).</summary>
    public class Windows
    {
        private readonly Application _application;

        internal Windows(Application application)
        {
            _application = application;
        }

        public int Count
        {
            get { return _application.Documents.Count; }
        }
    }

    public class Window
    {
        internal Window(Application application, Document document)
        {
            Application = application;
            Document = document;
            View = new View();
            ActivePane = new Pane();
        }

        public Application Application { get; private set; }

        public Document Document { get; private set; }

        public View View { get; private set; }

        public Pane ActivePane { get; private set; }

        public WdShowSourceDocuments ShowSourceDocuments { get; set; }
    }

    public class Pane
    {
        internal Pane()
        {
            View = new View();
        }

        public View View { get; private set; }
    }

    public class View
    {
        public WdViewType Type { get; set; } = WdViewType.wdPrintView;

        public WdSpecialPane SplitSpecial { get; set; } = WdSpecialPane.wdPaneNone;
    }
}
