// Stand-in for DevExpress (DevExpress.Xpf.LayoutControl): the layout control, its groups and labelled items.
// The groups are panels that hold their children; they arrange them as a stack panel of their orientation would.
using System;
using System.Windows;
using System.Windows.Controls;

namespace DevExpress.Xpf.LayoutControl {
	public enum LayoutGroupView { Group, GroupBox, Tabs }
	public enum LayoutItemLabelsAlignment { Default, Local }
	public enum LayoutItemLabelPosition { Left, Top }

	public class LayoutGroup : StackPanel {
		public static readonly DependencyProperty HeaderProperty = DP.Reg<LayoutGroup, object>("Header");
		public static readonly DependencyProperty ViewProperty = DP.Reg<LayoutGroup, LayoutGroupView>("View");
		public static readonly DependencyProperty IsCollapsedProperty = DP.TwoWay<LayoutGroup, bool>("IsCollapsed");
		public static readonly DependencyProperty IsCollapsibleProperty = DP.Reg<LayoutGroup, bool>("IsCollapsible");
		public static readonly DependencyProperty ItemLabelTemplateProperty = DP.Reg<LayoutGroup, DataTemplate>("ItemLabelTemplate");
		public static readonly DependencyProperty ItemSpaceProperty = DP.Reg<LayoutGroup, double>("ItemSpace", 4d);
		public static readonly DependencyProperty PaddingProperty = DP.Reg<LayoutGroup, Thickness>("Padding");

		public object Header { get => GetValue(HeaderProperty); set => SetValue(HeaderProperty, value); }
		public LayoutGroupView View { get => (LayoutGroupView)GetValue(ViewProperty); set => SetValue(ViewProperty, value); }
		public bool IsCollapsed { get => (bool)GetValue(IsCollapsedProperty); set => SetValue(IsCollapsedProperty, value); }
		public bool IsCollapsible { get => (bool)GetValue(IsCollapsibleProperty); set => SetValue(IsCollapsibleProperty, value); }
		public DataTemplate ItemLabelTemplate { get => (DataTemplate)GetValue(ItemLabelTemplateProperty); set => SetValue(ItemLabelTemplateProperty, value); }
		public double ItemSpace { get => (double)GetValue(ItemSpaceProperty); set => SetValue(ItemSpaceProperty, value); }
		public Thickness Padding { get => (Thickness)GetValue(PaddingProperty); set => SetValue(PaddingProperty, value); }
	}

	public class LayoutControl : LayoutGroup {
		public static readonly DependencyProperty ItemLabelsAlignmentProperty = DP.Reg<LayoutControl, LayoutItemLabelsAlignment>("ItemLabelsAlignment");
		public static readonly DependencyProperty AllowItemSizingProperty = DP.Reg<LayoutControl, bool>("AllowItemSizing");

		public LayoutItemLabelsAlignment ItemLabelsAlignment { get => (LayoutItemLabelsAlignment)GetValue(ItemLabelsAlignmentProperty); set => SetValue(ItemLabelsAlignmentProperty, value); }
		public bool AllowItemSizing { get => (bool)GetValue(AllowItemSizingProperty); set => SetValue(AllowItemSizingProperty, value); }
	}

	public class LayoutItem : ContentControl {
		public static readonly DependencyProperty LabelProperty = DP.Reg<LayoutItem, object>("Label");
		public static readonly DependencyProperty LabelTemplateProperty = DP.Reg<LayoutItem, DataTemplate>("LabelTemplate");
		public static readonly DependencyProperty LabelPositionProperty = DP.Reg<LayoutItem, LayoutItemLabelPosition>("LabelPosition");
		public static readonly DependencyProperty LabelHorizontalAlignmentProperty = DP.Reg<LayoutItem, HorizontalAlignment>("LabelHorizontalAlignment");
		public static readonly DependencyProperty LabelVerticalAlignmentProperty = DP.Reg<LayoutItem, VerticalAlignment>("LabelVerticalAlignment", VerticalAlignment.Center);

		public object Label { get => GetValue(LabelProperty); set => SetValue(LabelProperty, value); }
		public DataTemplate LabelTemplate { get => (DataTemplate)GetValue(LabelTemplateProperty); set => SetValue(LabelTemplateProperty, value); }
		public LayoutItemLabelPosition LabelPosition { get => (LayoutItemLabelPosition)GetValue(LabelPositionProperty); set => SetValue(LabelPositionProperty, value); }
		public HorizontalAlignment LabelHorizontalAlignment { get => (HorizontalAlignment)GetValue(LabelHorizontalAlignmentProperty); set => SetValue(LabelHorizontalAlignmentProperty, value); }
		public VerticalAlignment LabelVerticalAlignment { get => (VerticalAlignment)GetValue(LabelVerticalAlignmentProperty); set => SetValue(LabelVerticalAlignmentProperty, value); }
	}

	public class GroupBox : System.Windows.Controls.GroupBox {
	}

	public class Tile : ContentControl {
		public static readonly DependencyProperty HeaderProperty = DP.Reg<Tile, object>("Header");
		public object Header { get => GetValue(HeaderProperty); set => SetValue(HeaderProperty, value); }

		public event EventHandler Click;
		public void PerformClick() { Click?.Invoke(this, EventArgs.Empty); }
	}
}
