// Stand-in for the PowerPoint interop assembly (Microsoft.Office.Interop.PowerPoint): the presentation
// program as a plain host program. It keeps its open presentations and their windows; presentations are
// read from and written to paths as plain files (no slide engine), and it has no printer.
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    public interface _Application
    {
        string Version { get; }

        Presentations Presentations { get; }

        void Quit();
    }

    [ProgId("PowerPoint.Application")]
    public class Application : _Application
    {
        public Application()
        {
            Presentations = new Presentations(this);
        }

        /// <summary>The object-model version this stand-in follows (major.minor).</summary>
        public string Version
        {
            get { return "16.0"; }
        }

        public MsoTriState Visible { get; set; } = MsoTriState.msoFalse;

        public Presentations Presentations { get; private set; }

        public DocumentWindow ActiveWindow
        {
            get
            {
                Presentation active = Presentations.Items.Active;
                if (active == null || active.Window == null)
                    throw new COMException("Application.ActiveWindow : Invalid request. There is no currently active document window.");
                return active.Window;
            }
        }

        public Presentation ActivePresentation
        {
            get
            {
                Presentation active = Presentations.Items.Active;
                if (active == null)
                    throw new COMException("Application.ActivePresentation : Invalid request. There is no active presentation.");
                return active;
            }
        }

        public void Activate()
        {
            Visible = MsoTriState.msoTrue;
        }

        public void Quit()
        {
            foreach (Presentation presentation in Presentations.Items.ToArray())
                presentation.Close();
            Visible = MsoTriState.msoFalse;
        }
    }
}
