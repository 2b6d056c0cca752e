// Stand-in for the Word interop assembly (Microsoft.Office.Interop.Word): the window of each open
// document, its pane and its view (no screen is drawn; the settings are kept).
using System.Collections;
using System.Collections.Generic;

namespace Microsoft.Office.Interop.Word
{
    public class Windows : IEnumerable
    {
        private readonly Application _application;

        internal Windows(Application application)
        {
            _application = application;
        }

        private List<Window> Items()
        {
            List<Window> items = new List<Window>();
            foreach (Document document in _application.Documents)
                items.Add(document.ActiveWindow);
            return items;
        }

        public int Count
        {
            get { return Items().Count; }
        }

        public IEnumerator GetEnumerator()
        {
            return Items().GetEnumerator();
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

        public WdShowSourceDocuments ShowSourceDocuments { get; set; } = WdShowSourceDocuments.wdShowSourceDocumentsNone;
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
