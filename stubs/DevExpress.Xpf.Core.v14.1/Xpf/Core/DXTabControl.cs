// Stand-in for DevExpress (DevExpress.Xpf.Core): the tab control and its tab items; a selected tab is reported as changed and shown.
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using DevExpress.Xpf.Docking;

namespace DevExpress.Xpf.Core {
	public delegate void TabControlSelectionChangedEventHandler(object sender, TabControlSelectionChangedEventArgs e);

	public class TabControlSelectionChangedEventArgs : RoutedEventArgs {
		public TabControlSelectionChangedEventArgs(int oldSelectedIndex, int newSelectedIndex, object oldSelectedItem, object newSelectedItem) {
			OldSelectedIndex = oldSelectedIndex; NewSelectedIndex = newSelectedIndex;
			OldSelectedItem = oldSelectedItem; NewSelectedItem = newSelectedItem;
		}
		public int OldSelectedIndex { get; }
		public int NewSelectedIndex { get; }
		public object OldSelectedItem { get; }
		public object NewSelectedItem { get; }
	}

	public delegate void TabControlTabShownEventHandler(object sender, TabControlTabShownEventArgs e);

	public class TabControlTabShownEventArgs : RoutedEventArgs {
		public TabControlTabShownEventArgs(int tabIndex, object item) { TabIndex = tabIndex; Item = item; }
		public int TabIndex { get; }
		public object Item { get; }
	}

	public partial class DXTabControl : Selector {
		public static readonly DependencyProperty SelectedTabIndexProperty = DP.TwoWay<DXTabControl, int>("SelectedTabIndex", -1,
			(d, e) => ((DXTabControl)d).SelectedIndex = (int)e.NewValue);
		public static readonly DependencyProperty ClosePageButtonShowModeProperty = DP.Reg<DXTabControl, ClosePageButtonShowMode>("ClosePageButtonShowMode");
		public static readonly DependencyProperty HorizontalHeaderContentAlignmentProperty = DP.Reg<DXTabControl, HorizontalAlignment>("HorizontalHeaderContentAlignment");
		public static readonly DependencyProperty ItemHeaderMarginProperty = DP.Reg<DXTabControl, Thickness>("ItemHeaderMargin");

		public event TabControlSelectionChangedEventHandler SelectionChanged;
		public event TabControlTabShownEventHandler TabShown;

		public int SelectedTabIndex { get => (int)GetValue(SelectedTabIndexProperty); set => SetValue(SelectedTabIndexProperty, value); }
		public ClosePageButtonShowMode ClosePageButtonShowMode { get => (ClosePageButtonShowMode)GetValue(ClosePageButtonShowModeProperty); set => SetValue(ClosePageButtonShowModeProperty, value); }
		public HorizontalAlignment HorizontalHeaderContentAlignment { get => (HorizontalAlignment)GetValue(HorizontalHeaderContentAlignmentProperty); set => SetValue(HorizontalHeaderContentAlignmentProperty, value); }
		public Thickness ItemHeaderMargin { get => (Thickness)GetValue(ItemHeaderMarginProperty); set => SetValue(ItemHeaderMarginProperty, value); }
		public DXTabItem SelectedContainer => SelectedIndex < 0 ? null : ItemContainerGenerator.ContainerFromIndex(SelectedIndex) as DXTabItem ?? Items[SelectedIndex] as DXTabItem;

		protected override bool IsItemItsOwnContainerOverride(object item) { return item is DXTabItem; }
		protected override DependencyObject GetContainerForItemOverride() { return new DXTabItem(); }

		protected override void OnSelectionChanged(SelectionChangedEventArgs e) {
			base.OnSelectionChanged(e);
			int oldIndex = e.RemovedItems.Count > 0 ? Items.IndexOf(e.RemovedItems[0]) : -1;
			SelectedTabIndex = SelectedIndex;
			SelectionChanged?.Invoke(this, new TabControlSelectionChangedEventArgs(oldIndex, SelectedIndex,
				e.RemovedItems.Count > 0 ? e.RemovedItems[0] : null, SelectedItem));
			if (SelectedIndex >= 0) TabShown?.Invoke(this, new TabControlTabShownEventArgs(SelectedIndex, SelectedItem));
		}
	}

	public class DXTabItem : HeaderedContentControl {
		public static readonly DependencyProperty IsSelectedProperty = Selector.IsSelectedProperty.AddOwner(typeof(DXTabItem));
		public static readonly DependencyProperty ShowCloseButtonProperty = DP.Reg<DXTabItem, bool>("ShowCloseButton");

		public bool IsSelected { get => (bool)GetValue(IsSelectedProperty); set => SetValue(IsSelectedProperty, value); }
		public bool ShowCloseButton { get => (bool)GetValue(ShowCloseButtonProperty); set => SetValue(ShowCloseButtonProperty, value); }
	}

	public class TabPanel : StackPanel {
	}
}
