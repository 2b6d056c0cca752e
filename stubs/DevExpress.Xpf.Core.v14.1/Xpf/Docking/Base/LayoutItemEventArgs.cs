// Stand-in for DevExpress (DevExpress.Xpf.Docking.Base): the event data of a layout item resized or moved.
using System.Windows;

namespace DevExpress.Xpf.Docking.Base {
	public delegate void LayoutItemSizeChangedEventHandler(object sender, LayoutItemSizeChangedEventArgs e);
	public delegate void LayoutItemMovedEventHandler(object sender, LayoutItemMovedEventArgs e);

	public class LayoutItemSizeChangedEventArgs : ItemEventArgs {
		public LayoutItemSizeChangedEventArgs(BaseLayoutItem item, bool widthChanged, GridLength value, GridLength prevValue) : base(item) {
			WidthChanged = widthChanged; Value = value; PrevValue = prevValue;
		}
		public bool WidthChanged { get; }
		public bool HeightChanged => !WidthChanged;
		public GridLength Value { get; }
		public GridLength PrevValue { get; }
	}

	public class LayoutItemMovedEventArgs : ItemEventArgs {
		public LayoutItemMovedEventArgs(BaseLayoutItem item, BaseLayoutItem target) : base(item) { Target = target; }
		public BaseLayoutItem Target { get; }
	}
}
