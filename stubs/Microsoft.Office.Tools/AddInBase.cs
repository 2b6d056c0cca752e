// Stand-in for the VSTO runtime (Microsoft.Office.Tools): the base of an Office add-in and the host's
// contract with it. The host (here an example program, in place of Office) creates the add-in with a
// factory and a service provider, then calls EntryPoint.Initialize, InitializeDataBindings and
// FinishInitialization (which raises Startup), asks IAddInExtension for its ribbons, and at the end
// calls EntryPoint.OnShutdown (which raises Shutdown).
using System;
using System.Collections.Generic;
using System.Reflection;
using Microsoft.Office.Tools.Ribbon;

namespace Microsoft.Office.Tools
{
    /// <summary>The calls a host makes to start and stop an add-in.</summary>
    public interface EntryPoint
    {
        void Initialize();

        void InitializeDataBindings();

        void FinishInitialization();

        void OnShutdown();
    }

    /// <summary>The call a host makes to get an add-in's ribbons.</summary>
    public interface IAddInExtension
    {
        IRibbonExtension[] CreateRibbonObjects();
    }

    /// <summary>A document's cached data; add-ins here have no document cache, so DataHost is Nothing.</summary>
    public interface ICachedDataProvider
    {
        bool IsCacheInitialized { get; }

        void FillCachedData(object hostItem);

        void StartCaching(object hostItem, string memberName);

        void StopCaching(object hostItem, string memberName);

        bool IsCached(object hostItem, string memberName);

        bool NeedsFill(object hostItem, string memberName);
    }

    public abstract class AddInBase : EntryPoint, IAddInExtension
    {
        private readonly IServiceProvider _serviceProvider;

        protected AddInBase(Factory factory, IServiceProvider serviceProvider, string primaryCookie, string identifier)
        {
            _serviceProvider = serviceProvider;
        }

        public event EventHandler Startup;

        public event EventHandler Shutdown;

        public ICachedDataProvider DataHost
        {
            get { return null; }
        }

        /// <summary>The host's object (its Application): from the host's service provider, or else a new one of that type.</summary>
        protected T GetHostItem<T>(Type type, string primaryCookie)
        {
            object item = _serviceProvider == null ? null : _serviceProvider.GetService(type);
            if (item == null)
                item = Activator.CreateInstance(type);
            return (T)item;
        }

        protected virtual void Initialize()
        {
        }

        protected virtual void InitializeDataBindings()
        {
        }

        protected virtual void FinishInitialization()
        {
        }

        protected void BeginInit()
        {
        }

        protected void EndInit()
        {
        }

        protected void OnStartup()
        {
            EventHandler handler = Startup;
            if (handler != null)
                handler(this, EventArgs.Empty);
        }

        protected virtual void OnShutdown()
        {
            EventHandler handler = Shutdown;
            if (handler != null)
                handler(this, EventArgs.Empty);
        }

        /// <summary>Creates one of each ribbon class in the add-in's assembly.</summary>
        protected virtual IRibbonExtension[] CreateRibbonObjects()
        {
            List<IRibbonExtension> ribbons = new List<IRibbonExtension>();
            foreach (Type type in GetType().Assembly.GetTypes())
            {
                if (type.IsAbstract || !typeof(RibbonBase).IsAssignableFrom(type) || type.GetConstructor(Type.EmptyTypes) == null)
                    continue;
                ribbons.Add((IRibbonExtension)Activator.CreateInstance(type));
            }
            return ribbons.ToArray();
        }

        void EntryPoint.Initialize()
        {
            Initialize();
        }

        void EntryPoint.InitializeDataBindings()
        {
            InitializeDataBindings();
        }

        void EntryPoint.FinishInitialization()
        {
            FinishInitialization();
        }

        void EntryPoint.OnShutdown()
        {
            OnShutdown();
        }

        /// <summary>Creates the ribbons and loads them, as the host's ribbon UI does.</summary>
        IRibbonExtension[] IAddInExtension.CreateRibbonObjects()
        {
            IRibbonExtension[] ribbons = CreateRibbonObjects();
            foreach (IRibbonExtension ribbon in ribbons)
            {
                RibbonBase ribbonBase = ribbon as RibbonBase;
                if (ribbonBase != null)
                    ribbonBase.RaiseLoad();
            }
            return ribbons;
        }
    }
}
