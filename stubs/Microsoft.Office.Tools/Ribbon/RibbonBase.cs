// Stand-in for the VSTO runtime (Microsoft.Office.Tools.Ribbon): the base of a designed ribbon, the
// factory that makes its controls and keeps the ribbons made with it, and the collection the add-in's
// Globals reads them from.
using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace Microsoft.Office.Tools.Ribbon
{
    public interface IRibbonExtension : IDisposable
    {
    }

    public delegate void RibbonUIEventHandler(object sender, RibbonUIEventArgs e);

    public class RibbonUIEventArgs : EventArgs
    {
    }

    public abstract class RibbonBase : Component, IRibbonExtension
    {
        protected RibbonBase(RibbonFactory factory)
        {
            Factory = factory;
            Tabs = new List<RibbonTab>();
            factory.Register(this);
        }

        public RibbonFactory Factory { get; private set; }

        public string Name { get; set; }

        /// <summary>The host window kinds the ribbon shows in, e.g. "Microsoft.Word.Document".</summary>
        public string RibbonType { get; set; }

        public IList<RibbonTab> Tabs { get; private set; }

        public event RibbonUIEventHandler Load;

        internal void RaiseLoad()
        {
            RibbonUIEventHandler handler = Load;
            if (handler != null)
                handler(this, new RibbonUIEventArgs());
        }
    }

    public class RibbonFactory
    {
        private readonly List<RibbonBase> _ribbons = new List<RibbonBase>();

        internal RibbonFactory()
        {
            RibbonPosition = new RibbonPositionStatics();
        }

        internal void Register(RibbonBase ribbon)
        {
            _ribbons.Add(ribbon);
        }

        internal T Find<T>() where T : RibbonBase
        {
            foreach (RibbonBase ribbon in _ribbons)
            {
                if (ribbon is T)
                    return (T)ribbon;
            }
            return null;
        }

        public RibbonPositionStatics RibbonPosition { get; private set; }

        public RibbonTab CreateRibbonTab()
        {
            return new RibbonTab();
        }

        public RibbonGroup CreateRibbonGroup()
        {
            return new RibbonGroup();
        }

        public RibbonButton CreateRibbonButton()
        {
            return new RibbonButton();
        }

        public RibbonMenu CreateRibbonMenu()
        {
            return new RibbonMenu();
        }
    }

    public abstract class RibbonCollectionBase
    {
        private readonly RibbonFactory _factory;

        protected RibbonCollectionBase(RibbonFactory factory)
        {
            _factory = factory;
        }

        /// <summary>The ribbon of type T the host has created, or Nothing before it has.</summary>
        protected T GetRibbon<T>() where T : RibbonBase
        {
            return _factory.Find<T>();
        }
    }

    public class RibbonPositionStatics
    {
        internal RibbonPositionStatics()
        {
        }

        public RibbonPosition AfterOfficeId(string officeId)
        {
            return new RibbonPosition(officeId);
        }
    }

    /// <summary>A place after a built-in control, group or tab.</summary>
    public class RibbonPosition
    {
        internal RibbonPosition(string officeId)
        {
            OfficeId = officeId;
        }

        internal string OfficeId { get; private set; }
    }
}
