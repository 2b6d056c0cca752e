// Stand-in for the VSTO runtime (Microsoft.Office.Tools.Ribbon): the tabs, groups, buttons and menus of
// a designed ribbon. No ribbon is drawn: each keeps its settings and items, and a button raises Click
// when the host presses it (PerformClick).
using System;
using System.Collections.Generic;
using System.Drawing;
using Microsoft.Office.Core;

namespace Microsoft.Office.Tools.Ribbon
{
    public enum RibbonControlIdType
    {
        Office = 1
    }

    /// <summary>Which tab a ribbon tab is: one of its own, or a built-in one named by OfficeId.</summary>
    public class RibbonControlId
    {
        internal RibbonControlId()
        {
        }

        public RibbonControlIdType ControlIdType { get; set; }

        public string OfficeId { get; set; }
    }

    public abstract class RibbonComponent
    {
        public string Name { get; set; }

        public string Label { get; set; }

        public object Tag { get; set; }

        public void SuspendLayout()
        {
        }

        public void ResumeLayout(bool performLayout)
        {
        }

        public void PerformLayout()
        {
        }
    }

    public abstract class RibbonControl : RibbonComponent
    {
    }

    public class RibbonTab : RibbonComponent
    {
        internal RibbonTab()
        {
            ControlId = new RibbonControlId();
            Groups = new List<RibbonGroup>();
        }

        public RibbonControlId ControlId { get; private set; }

        public IList<RibbonGroup> Groups { get; private set; }
    }

    public class RibbonGroup : RibbonComponent
    {
        internal RibbonGroup()
        {
            Items = new List<RibbonControl>();
        }

        public IList<RibbonControl> Items { get; private set; }

        public RibbonPosition Position { get; set; }
    }

    public class RibbonMenu : RibbonControl
    {
        internal RibbonMenu()
        {
            Items = new List<RibbonControl>();
        }

        public IList<RibbonControl> Items { get; private set; }
    }

    public delegate void RibbonControlEventHandler(object sender, RibbonControlEventArgs e);

    public class RibbonControlEventArgs : EventArgs
    {
        internal RibbonControlEventArgs()
        {
        }
    }

    public class RibbonButton : RibbonControl
    {
        internal RibbonButton()
        {
        }

        public RibbonControlSize ControlSize { get; set; }

        public Image Image { get; set; }

        public bool ShowImage { get; set; }

        public string ScreenTip { get; set; }

        public string SuperTip { get; set; }

        public event RibbonControlEventHandler Click;

        /// <summary>Presses the button, as the host does when the user clicks it.</summary>
        public void PerformClick()
        {
            RibbonControlEventHandler handler = Click;
            if (handler != null)
                handler(this, new RibbonControlEventArgs());
        }
    }
}
