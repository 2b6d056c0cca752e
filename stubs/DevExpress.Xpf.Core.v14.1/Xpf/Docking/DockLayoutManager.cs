// Stand-in for DevExpress (DevExpress.Xpf.Docking): the dock layout manager, which holds the root layout group and the auto-hide groups.
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using DevExpress.Xpf.Docking.Base;

namespace DevExpress.Xpf.Docking {
	[ContentProperty("LayoutRoot")]
	public partial class DockLayoutManager : Control {
		public static readonly DependencyProperty LayoutRootProperty = DP.Reg<DockLayoutManager, LayoutGroup>("LayoutRoot");
		public static readonly DependencyProperty AllowCustomizationProperty = DP.Reg<DockLayoutManager, bool>("AllowCustomization", true);
		public static readonly DependencyProperty ClosePageButtonShowModeProperty = DP.Reg<DockLayoutManager, ClosePageButtonShowMode>("ClosePageButtonShowMode");
		public static readonly DependencyProperty FloatingModeProperty = DP.Reg<DockLayoutManager, FloatingMode>("FloatingMode");

		public event DockOperationCompletedEventHandler DockOperationCompleted;

		public LayoutGroup LayoutRoot { get => (LayoutGroup)GetValue(LayoutRootProperty); set => SetValue(LayoutRootProperty, value); }
		public bool AllowCustomization { get => (bool)GetValue(AllowCustomizationProperty); set => SetValue(AllowCustomizationProperty, value); }
		public ClosePageButtonShowMode ClosePageButtonShowMode { get => (ClosePageButtonShowMode)GetValue(ClosePageButtonShowModeProperty); set => SetValue(ClosePageButtonShowModeProperty, value); }
		public FloatingMode FloatingMode { get => (FloatingMode)GetValue(FloatingModeProperty); set => SetValue(FloatingModeProperty, value); }
		public ObservableCollection<AutoHideGroup> AutoHideGroups { get; } = new ObservableCollection<AutoHideGroup>();
		public ObservableCollection<LayoutGroup> FloatGroups { get; } = new ObservableCollection<LayoutGroup>();
		public IDockController DockController => dockController ?? (dockController = new DockController(this));
		IDockController dockController;
	}

	public interface IDockController {
		bool Dock(BaseLayoutItem item);
	}

	/// <summary>Docks an item: takes it out of the auto-hide and floating groups and puts it in the root group.</summary>
	class DockController : IDockController {
		readonly DockLayoutManager manager;
		public DockController(DockLayoutManager manager) { this.manager = manager; }
		public bool Dock(BaseLayoutItem item) {
			if (item == null || manager.LayoutRoot == null) return false;
			foreach (LayoutGroup group in manager.AutoHideGroups) group.Items.Remove(item);
			foreach (LayoutGroup group in manager.FloatGroups) group.Items.Remove(item);
			if (!manager.LayoutRoot.Items.Contains(item)) manager.LayoutRoot.Items.Add(item);
			return true;
		}
	}
}
