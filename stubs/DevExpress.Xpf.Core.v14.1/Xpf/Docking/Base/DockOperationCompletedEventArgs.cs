// Stand-in for DevExpress (DevExpress.Xpf.Docking.Base): the event data of a completed dock operation.
using System.Windows;

namespace DevExpress.Xpf.Docking.Base {
	public enum DockOperation { Close, Dock, Float, Hide, Move, Reorder, Resize, Restore }

	public delegate void DockOperationCompletedEventHandler(object sender, DockOperationCompletedEventArgs e);

	public class ItemEventArgs : RoutedEventArgs {
		public ItemEventArgs(BaseLayoutItem item) { Item = item; }
		public BaseLayoutItem Item { get; }
	}

	public class DockOperationCompletedEventArgs : ItemEventArgs {
		public DockOperationCompletedEventArgs(BaseLayoutItem item, DockOperation operation) : base(item) { DockOperation = operation; }
		public DockOperation DockOperation { get; }
	}
}
