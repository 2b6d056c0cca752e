/*
 * Mirrors a main page's demo-module state into a toolbar model and turns the toolbar's toggle
 * buttons into view changes that are written back to that page. The constructor subscribes to each
 * Parent change event and at once replays Parent's current value, so every mirrored property
 * starts in step with Parent. Two button groups are kept exclusive: the Demo and Code buttons
 * drive DemoModuleView, and the Options, Themes, Touchline, About and Sidebar buttons drive
 * OptionsView and IsOptionsExpanded. While a resync rewrites a group, the updateModuleView and
 * updateOptionsView flags stop the button handlers from reacting, and the resulting view is then
 * assigned to Parent. Touch and dark theme availability are derived from AllowThemes and
 * per-module support flags.
 */
using DevExpress.DemoData.Helpers;
using DevExpress.DemoData.Model;
using System.Windows.Input;
using System.Windows;
using DevExpress.Data.Internal;
using System.Windows.Media;
#pragma warning disable 1591

namespace DevExpress.Xpf.DemoBase.Internal {
    public sealed class DemoBaseControlToobar : DemoBaseControlOrdinarPart {
        /// <summary>
        /// Each wrapper is held in a field for the toolbar's lifetime, and its Handler, not the
        /// method itself, is what gets attached to the matching Parent event.
        /// </summary>
        WeakEventHandler<ThePropertyChangedEventArgs<LString>> onParentModuleTitleChanged;
        WeakEventHandler<ThePropertyChangedEventArgs<bool>> onParentModuleAllowRtlChanged;
        WeakEventHandler<ThePropertyChangedEventArgs<Visibility>> onParentModuleSidebarVisibilityChanged;
        WeakEventHandler<ThePropertyChangedEventArgs<string>> onParentModuleSidebarTagChanged;
        WeakEventHandler<ThePropertyChangedEventArgs<ImageSource>> onParentModuleSidebarIconChanged;
        WeakEventHandler<ThePropertyChangedEventArgs<ImageSource>> onParentModuleSidebarIconSelectedChanged;
        WeakEventHandler<ThePropertyChangedEventArgs<DemoModuleControlOptionsView>> onParentOptionsViewChanged;
        WeakEventHandler<ThePropertyChangedEventArgs<DemoModuleControlView>> onParentDemoModuleViewChanged;
        WeakEventHandler<ThePropertyChangedEventArgs<bool>> onParentIsOptionsExpandedChanged;
        WeakEventHandler<ThePropertyChangedEventArgs<FlowDirection>> onParentDemoFlowDirectionChanged;

        LString title;
        DemoModuleControlView demoModuleView;
        DemoModuleControlOptionsView optionsView;
        DemoBaseControlMainPage parent;
        FlowDirection demoFlowDirection;
        bool hasOptions;
        /// <summary>
        /// Toggle button states. The resync methods clear a whole group and then set at most one
        /// button in it back to true.
        /// </summary>
        bool allowThemes, demoButtonIsChecked, csCodeButtonIsChecked, optionsButtonIsChecked;
        bool themesButtonIsChecked, touchlineThemesButtonIsChecked, aboutButtonIsChecked, sidebarButtonIsChecked;
        /// <summary>
        /// Re-entrancy guards. While one is true, the button handlers of that group return at once,
        /// so clearing and re-checking buttons during a resync does not feed back into
        /// DemoModuleView, OptionsView or IsOptionsExpanded.
        /// </summary>
        bool updateModuleView, updateOptionsView, isOptionsExpanded;
        bool allowRtl;
        bool supportTouchThemes;
        bool supportDarkThemes;
        Visibility sidebarVisibility;
        string sidebarTag;
        ImageSource sidebarIcon;
        ImageSource sidebarIconSelected;
        bool allowTouchThemes;
        bool allowDarkThemes;

        public DemoBaseControlToobar(DemoBaseControlMainPage parent, DemoBaseControl demoBaseControl)
            : base(demoBaseControl) {
            // These defaults hold only until the replay calls below. Those calls overwrite them
            // with Parent's current values.
            demoButtonIsChecked = true;
            optionsButtonIsChecked = true;
            allowRtl = true;
            sidebarVisibility = Visibility.Collapsed;
            onParentModuleTitleChanged = new WeakEventHandler<ThePropertyChangedEventArgs<LString>>(OnParentModuleTitleChanged);
            onParentModuleAllowRtlChanged = new WeakEventHandler<ThePropertyChangedEventArgs<bool>>(OnParentModuleAllowRtlChanged);
            onParentOptionsViewChanged = new WeakEventHandler<ThePropertyChangedEventArgs<DemoModuleControlOptionsView>>(OnParentOptionsViewChanged);
            onParentDemoModuleViewChanged = new WeakEventHandler<ThePropertyChangedEventArgs<DemoModuleControlView>>(OnParentDemoModuleViewChanged);
            onParentIsOptionsExpandedChanged = new WeakEventHandler<ThePropertyChangedEventArgs<bool>>(OnParentIsOptionsExpandedChanged);
            onParentDemoFlowDirectionChanged = new WeakEventHandler<ThePropertyChangedEventArgs<FlowDirection>>(OnParentDemoFlowDirectionChanged);
            onParentModuleSidebarVisibilityChanged = new WeakEventHandler<ThePropertyChangedEventArgs<Visibility>>(OnParentModuleSidebarVisibilityChanged);
            onParentModuleSidebarTagChanged = new WeakEventHandler<ThePropertyChangedEventArgs<string>>(OnParentModuleSidebarTagChanged);
            onParentModuleSidebarIconChanged = new WeakEventHandler<ThePropertyChangedEventArgs<ImageSource>>(OnParentModuleSidebarIconChanged);
            onParentModuleSidebarIconSelectedChanged = new WeakEventHandler<ThePropertyChangedEventArgs<ImageSource>>(OnParentModuleSidebarIconSelectedChanged);

            // Parent must be assigned first, because every following step subscribes through it or
            // reads its current value.
            Parent = parent;
            Parent.SidebarVisibilityChanged += onParentModuleSidebarVisibilityChanged.Handler;
            Parent.SidebarTagChanged += onParentModuleSidebarTagChanged.Handler;
            Parent.SidebarIconChanged += onParentModuleSidebarIconChanged.Handler;
            Parent.SidebarIconSelectedChanged += onParentModuleSidebarIconSelectedChanged.Handler;
            // Each subscription is paired with an immediate handler call that carries Parent's
            // current value. The handlers read only NewValue, so the first argument has no effect.
            OnParentModuleSidebarVisibilityChanged(Parent, new ThePropertyChangedEventArgs<Visibility>(Visibility.Collapsed, Parent.SidebarVisibility));
            OnParentModuleSidebarTagChanged(Parent, new ThePropertyChangedEventArgs<string>("Sidebar", Parent.SidebarTag));
            OnParentModuleSidebarIconChanged(Parent, new ThePropertyChangedEventArgs<ImageSource>(null, Parent.SidebarIcon));
            OnParentModuleSidebarIconSelectedChanged(Parent, new ThePropertyChangedEventArgs<ImageSource>(null, Parent.SidebarIconSelected));

            Parent.ModuleTitleChanged += onParentModuleTitleChanged.Handler;
            OnParentModuleTitleChanged(Parent, new ThePropertyChangedEventArgs<LString>(null, Parent.ModuleTitle));

            Parent.AllowRtlChanged += onParentModuleAllowRtlChanged.Handler;
            OnParentModuleAllowRtlChanged(Parent, new ThePropertyChangedEventArgs<bool>(true, Parent.AllowRtl));

            Parent.OptionsViewChanged += onParentOptionsViewChanged.Handler;
            // The replay goes through the OptionsView setter. Its callback,
            // RaiseOptionsViewChanged, resyncs the option buttons and assigns OptionsView back to
            // Parent. HasOptions is still false at this point, so an Options view leaves the
            // Options button unchecked.
            OnParentOptionsViewChanged(Parent, new ThePropertyChangedEventArgs<DemoModuleControlOptionsView>(DemoModuleControlOptionsView.Options, Parent.OptionsView));

            Parent.DemoModuleViewChanged += onParentDemoModuleViewChanged.Handler;
            OnParentDemoModuleViewChanged(Parent, new ThePropertyChangedEventArgs<DemoModuleControlView>(DemoModuleControlView.Demo, Parent.DemoModuleView));

            // Subscribed with the method directly, not through its weak wrapper, followed by a
            // catch-up call so IsOptionsExpanded starts from the parent's current value.
            Parent.IsOptionsExpandedChanged += OnParentIsOptionsExpandedChanged;
            OnParentIsOptionsExpandedChanged(Parent, new ThePropertyChangedEventArgs<bool>(false, Parent.IsOptionsExpanded));

            Parent.DemoFlowDirectionChanged += onParentDemoFlowDirectionChanged.Handler;
            OnParentDemoFlowDirectionChanged(Parent, new ThePropertyChangedEventArgs<FlowDirection>(FlowDirection.LeftToRight, Parent.DemoFlowDirection));

            // Runs last, after every mirrored property has been filled from Parent.
            Initialized();
        }
        public DemoBaseControlMainPage Parent {
            get { return parent; }
            // No change callback is passed, unlike the view properties below.
            private set { SetProperty(ref parent, value, "Parent", null); }
        }
        public LString Title {
            get { return title; }
            set { SetProperty(ref title, value, "Title"); }
        }
        public bool AllowRtl {
            get { return allowRtl; }
            set { SetProperty(ref allowRtl, value, "AllowRtl"); }
        }
        public DemoModuleControlView DemoModuleView {
            get { return demoModuleView; }
            // Changed only by Parent's DemoModuleViewChanged handler or by the Demo and Code
            // button handlers. Its callback then resyncs both buttons.
            private set {
                SetProperty(ref demoModuleView, value, "DemoModuleView", RaiseDemoModuleViewChanged);
            }
        }
        public DemoModuleControlOptionsView OptionsView {
            get { return optionsView; }
            private set { SetProperty(ref optionsView, value, "OptionsView", RaiseOptionsViewChanged); }
        }
        public bool IsOptionsExpanded {
            get { return isOptionsExpanded; }
            private set { SetProperty(ref isOptionsExpanded, value, "IsOptionsExpanded", RaiseIsOptionsExpandedChanged);}
        }
        public bool DemoButtonIsChecked {
            get { return demoButtonIsChecked; }
            set { SetProperty(ref demoButtonIsChecked, value, "DemoButtonIsChecked", RaiseDemoButtonIsChecked); }
        }
        public bool CodeButtonIsChecked {
            get { return csCodeButtonIsChecked; }
            set { SetProperty(ref csCodeButtonIsChecked, value, "CodeButtonIsChecked", RaiseCodeButtonIsChecked); }
        }
        public bool OptionsButtonIsChecked {
            get { return optionsButtonIsChecked; }
            set { SetProperty(ref optionsButtonIsChecked, value, "OptionsButtonIsChecked", RaiseOptionsButtonIsCheckedChanged); }
        }
        public bool SidebarButtonIsChecked {
            get { return sidebarButtonIsChecked; }
            set { SetProperty(ref sidebarButtonIsChecked, value, "SidebarButtonIsChecked", RaiseSidebarButtonIsCheckedChanged); }
        }
        public bool ThemesButtonIsChecked {
            get { return themesButtonIsChecked; }
            set { SetProperty(ref themesButtonIsChecked, value, "ThemesButtonIsChecked", RaiseThemesButtonIsCheckedChanged); }
        }
        public bool TouchlineThemesButtonIsChecked {
            get { return touchlineThemesButtonIsChecked; }
            set { SetProperty(ref touchlineThemesButtonIsChecked, value, "TouchlineThemesButtonIsChecked", RaiseTouchlineThemesButtonIsCheckedChanged); }
        }
        public bool AboutButtonIsChecked {
            get { return aboutButtonIsChecked; }
            set { SetProperty(ref aboutButtonIsChecked, value, "AboutButtonIsChecked", RaiseAboutButtonIsCheckedChanged); }
        }
        public FlowDirection DemoFlowDirection {
            get { return demoFlowDirection; }
            set {
                var oldValue = demoFlowDirection;
                // The old value is captured before SetProperty overwrites the field, so
                // DemoFlowDirectionChanged gets both values. The event is raised only when
                // SetProperty returns true.
                if(SetProperty(ref demoFlowDirection, value, "DemoFlowDirection")) {
                    RaiseDemoFlowDirectionChanged(oldValue, value);
                }
            }
        }
        /// <summary>
        /// HasOptions is read only when RaiseOptionsViewChanged handles the Options view. Setting
        /// it later does not re-check the Options button by itself.
        /// </summary>
        public bool HasOptions {
            get { return hasOptions; }
            set { SetProperty(ref hasOptions, value, "HasOptions"); }
        }
        public Visibility SidebarVisibility {
            get { return sidebarVisibility; }
            set { SetProperty(ref sidebarVisibility, value, "SidebarVisibility"); }
        }
        public string SidebarTag {
            get { return sidebarTag; }
            set { SetProperty(ref sidebarTag, value, "SidebarTag"); }
        }
        public ImageSource SidebarIcon {
            get { return sidebarIcon; }
            set { SetProperty(ref sidebarIcon, value, "SidebarIcon"); }
        }
        public ImageSource SidebarIconSelected {
            get { return sidebarIconSelected; }
            set { SetProperty(ref sidebarIconSelected, value, "SidebarIconSelected"); }
        }
        public bool AllowThemes {
            get { return allowThemes; }
            set { SetProperty(ref allowThemes, value, "AllowThemes", RaiseAllowThemesChanged); }
        }
        public bool SupportTouchThemes {
            get { return supportTouchThemes; }
            set { SetProperty(ref supportTouchThemes, value, "SupportTouchThemes", RaiseSupportTouchThemesChanged); }
        }
        public bool SupportDarkThemes {
            get { return supportDarkThemes; }
            set { SetProperty(ref supportDarkThemes, value, "SupportDarkThemes", RaiseSupportDarkThemesChanged); }
        }
        /// <summary>
        /// Derived value, written only by UpdateAllowTouchThemes.
        /// </summary>
        public bool AllowTouchThemes {
            get { return allowTouchThemes; }
            private set { SetProperty(ref allowTouchThemes, value, "AllowTouchThemes"); }
        }
        public bool AllowDarkThemes {
            get { return allowDarkThemes; }
            private set { SetProperty(ref allowDarkThemes, value, "AllowDarkThemes"); }
        }

        /// <summary>
        /// Raised by the DemoFlowDirection setter with the old and new direction.
        /// </summary>
        public event ThePropertyChangedEventHandler<FlowDirection> DemoFlowDirectionChanged;

        ICommand requestNextDemoCommand;
        public ICommand RequestNextDemoCommand {
            get {
                // Created on first access. Later reads return the same instance.
                if(requestNextDemoCommand == null)
                    requestNextDemoCommand = new DevExpress.Mvvm.DelegateCommand(DoRequestNextDemo);
                return requestNextDemoCommand;
            }
        }
        ICommand requestPrevDemoCommand;
        public ICommand RequestPrevDemoCommand {
            get {
                if(requestPrevDemoCommand == null)
                    requestPrevDemoCommand = new DevExpress.Mvvm.DelegateCommand(DoRequestPrevDemo);
                return requestPrevDemoCommand;
            }
        }
        /// <summary>
        /// Navigation is left to Parent. The toolbar only forwards the request.
        /// </summary>
        void DoRequestNextDemo() {
            Parent.RequestNextDemo();
        }
        void DoRequestPrevDemo() {
            Parent.RequestPrevDemo();
        }

        void RaiseAllowThemesChanged() {
            UpdateAllowTouchThemes();
            UpdateAllowDarkThemes();
        }
        void RaiseSupportTouchThemesChanged() {
            UpdateAllowTouchThemes();
        }
        void RaiseSupportDarkThemesChanged() {
            UpdateAllowDarkThemes();
        }
        /// <summary>
        /// Touch and dark theme availability need both the global theme switch and the module's
        /// support. AllowThemes changes refresh both, and each Support change refreshes its own.
        /// </summary>
        void UpdateAllowTouchThemes() {
            AllowTouchThemes = AllowThemes && SupportTouchThemes;
        }
        void UpdateAllowDarkThemes() {
            // For example, AllowThemes true and SupportDarkThemes false give false. Turning
            // AllowThemes off clears both derived flags whatever the support flags say.
            AllowDarkThemes = AllowThemes && SupportDarkThemes;
        }
        /// <summary>
        /// Each Parent handler copies NewValue into the same-named toolbar property. Any callback
        /// on that property's setter then runs as it would for a local change.
        /// </summary>
        void OnParentModuleTitleChanged(object sender, ThePropertyChangedEventArgs<LString> e) {
            Title = e.NewValue;
        }
        void OnParentModuleAllowRtlChanged(object sender, ThePropertyChangedEventArgs<bool> e) {
            AllowRtl = e.NewValue;
        }
        void OnParentOptionsViewChanged(object sender, ThePropertyChangedEventArgs<DemoModuleControlOptionsView> e) {
            OptionsView = e.NewValue;
        }
        void OnParentDemoModuleViewChanged(object sender, ThePropertyChangedEventArgs<DemoModuleControlView> e) {
            DemoModuleView = e.NewValue;
        }
        /// <summary>
        /// Setting IsOptionsExpanded runs RaiseIsOptionsExpandedChanged, which rechecks the option
        /// buttons and writes the value back to Parent.
        /// </summary>
        void OnParentIsOptionsExpandedChanged(object sender, ThePropertyChangedEventArgs<bool> e) {
            IsOptionsExpanded = e.NewValue;
        }
        void OnParentDemoFlowDirectionChanged(object sender, ThePropertyChangedEventArgs<FlowDirection> e) {
            DemoFlowDirection = e.NewValue;
        }
        void OnParentModuleSidebarVisibilityChanged(object sender, ThePropertyChangedEventArgs<Visibility> e) {
            SidebarVisibility = e.NewValue;
        }
        void OnParentModuleSidebarTagChanged(object sender, ThePropertyChangedEventArgs<string> e) {
            SidebarTag = e.NewValue;
        }
        void OnParentModuleSidebarIconChanged(object sender, ThePropertyChangedEventArgs<ImageSource> e) {
            SidebarIcon = e.NewValue;
        }
        void OnParentModuleSidebarIconSelectedChanged(object sender, ThePropertyChangedEventArgs<ImageSource> e) {
            SidebarIconSelected = e.NewValue;
        }
        /// <summary>
        /// Only checking the button selects a view. Unchecking it does nothing, so the view changes
        /// only when the other button is checked.
        /// </summary>
        void RaiseDemoButtonIsChecked() {
            if(updateModuleView) return;
            if(DemoButtonIsChecked)
                DemoModuleView = DemoModuleControlView.Demo;
        }
        /// <summary>
        /// For example, checking Code sets DemoModuleView to Code. RaiseDemoModuleViewChanged then
        /// unchecks Demo under the guard, so this handler and the Demo handler do not fire back.
        /// </summary>
        void RaiseCodeButtonIsChecked() {
            if(updateModuleView) return;
            if(CodeButtonIsChecked)
                DemoModuleView = DemoModuleControlView.Code;
        }
        /// <summary>
        /// The resync is done with both buttons cleared and then exactly one of them set. Any view
        /// other than Code checks the Demo button.
        /// </summary>
        void RaiseDemoModuleViewChanged() {
            updateModuleView = true;
            DemoButtonIsChecked = false;
            CodeButtonIsChecked = false;
            if(DemoModuleView == DemoModuleControlView.Code)
                CodeButtonIsChecked = true;
            else
                DemoButtonIsChecked = true;
            // The guard is cleared before Parent is updated, so that a later, separate button
            // click is handled normally.
            updateModuleView = false;
            Parent.DemoModuleView = DemoModuleView;
        }
        /// <summary>
        /// Checking the button selects the Options view and expands the panel. Unchecking it only
        /// collapses the panel, and OptionsView keeps its value.
        /// </summary>
        void RaiseOptionsButtonIsCheckedChanged() {
            if(updateOptionsView) return;
            if(OptionsButtonIsChecked) {
                OptionsView = DemoModuleControlOptionsView.Options;
            }
            // OptionsView is assigned first, so if the expansion state then changes,
            // RaiseIsOptionsExpandedChanged checks the button for the newly chosen view.
            IsOptionsExpanded = OptionsButtonIsChecked;
        }
        void RaiseDemoFlowDirectionChanged(FlowDirection oldValue, FlowDirection newValue) {
            if(DemoFlowDirectionChanged != null) DemoFlowDirectionChanged(this, new ThePropertyChangedEventArgs<FlowDirection>(oldValue, newValue));
        }
        /// <summary>
        /// For example, with the Options panel open, checking Themes sets OptionsView to Themes.
        /// That resync unchecks Options and checks Themes under the guard. IsOptionsExpanded then
        /// stays true, so its callback does not run again.
        /// </summary>
        void RaiseThemesButtonIsCheckedChanged() {
            if(updateOptionsView) return;
            if(ThemesButtonIsChecked) {
                OptionsView = DemoModuleControlOptionsView.Themes;
            }
            IsOptionsExpanded = ThemesButtonIsChecked;
        }
        /// <summary>
        /// Same pattern as the Options and Themes buttons, for the touchline themes view.
        /// </summary>
        void RaiseTouchlineThemesButtonIsCheckedChanged() {
            if(updateOptionsView) return;
            if(TouchlineThemesButtonIsChecked) {
                OptionsView = DemoModuleControlOptionsView.TouchlineThemes;
            }
            IsOptionsExpanded = TouchlineThemesButtonIsChecked;
        }
        /// <summary>
        /// Checking About maps to the Description view.
        /// </summary>
        void RaiseAboutButtonIsCheckedChanged() {
            if(updateOptionsView) return;
            if(AboutButtonIsChecked) {
                OptionsView = DemoModuleControlOptionsView.Description;
            }
            IsOptionsExpanded = AboutButtonIsChecked;
        }
        /// <summary>
        /// Same pattern, for the sidebar view.
        /// </summary>
        void RaiseSidebarButtonIsCheckedChanged() {
            if(updateOptionsView) return;
            if(SidebarButtonIsChecked) {
                OptionsView = DemoModuleControlOptionsView.Sidebar;
            }
            IsOptionsExpanded = SidebarButtonIsChecked;
        }
        /// <summary>
        /// All five option buttons are cleared, then at most one is checked for the new view.
        /// Options is checked only when HasOptions is true, and Sidebar only when SidebarVisibility
        /// is Visible. Otherwise the group is left with no button checked. IsOptionsExpanded is not
        /// changed here.
        /// </summary>
        void RaiseOptionsViewChanged() {
            updateOptionsView = true;
            OptionsButtonIsChecked = false;
            ThemesButtonIsChecked = false;
            TouchlineThemesButtonIsChecked = false;
            AboutButtonIsChecked = false;
            SidebarButtonIsChecked = false;
            switch(OptionsView) {
                case DemoModuleControlOptionsView.Description: AboutButtonIsChecked = true; break;
                case DemoModuleControlOptionsView.Themes: ThemesButtonIsChecked = true; break;
                case DemoModuleControlOptionsView.TouchlineThemes: TouchlineThemesButtonIsChecked = true; break;
                case DemoModuleControlOptionsView.Options: OptionsButtonIsChecked = HasOptions; break;
                case DemoModuleControlOptionsView.Sidebar: SidebarButtonIsChecked = SidebarVisibility == Visibility.Visible; break;
            }
            updateOptionsView = false;
            // Runs after the guard is cleared, so Parent receives the view that was already
            // applied to the buttons.
            Parent.OptionsView = OptionsView;
        }
        /// <summary>
        /// When collapsed, every option button ends unchecked. When expanded, the button for the
        /// current OptionsView is checked without checking HasOptions or SidebarVisibility, unlike
        /// RaiseOptionsViewChanged.
        /// </summary>
        void RaiseIsOptionsExpandedChanged() {
            updateOptionsView = true;
            OptionsButtonIsChecked = false;
            ThemesButtonIsChecked = false;
            TouchlineThemesButtonIsChecked = false;
            AboutButtonIsChecked = false;
            SidebarButtonIsChecked = false;
            if(IsOptionsExpanded) {
                switch(OptionsView) {
                    case DemoModuleControlOptionsView.Description: AboutButtonIsChecked = true; break;
                    case DemoModuleControlOptionsView.Themes: ThemesButtonIsChecked = true; break;
                    case DemoModuleControlOptionsView.TouchlineThemes: TouchlineThemesButtonIsChecked = true; break;
                    case DemoModuleControlOptionsView.Options: OptionsButtonIsChecked = true; break;
                    case DemoModuleControlOptionsView.Sidebar: SidebarButtonIsChecked = true; break;
                }
            }
            updateOptionsView = false;
            // Passes the expansion state to Parent only after the buttons match it and the guard
            // is cleared.
            Parent.IsOptionsExpanded = IsOptionsExpanded;
        }
    }
}
