// Stand-in for DevExpress (DevExpress.Xpf.LayoutControl): whether a layout child is a group, which 024's know-your-client
// form asks of the rows it builds.
using System.Windows;

namespace DevExpress.Xpf.LayoutControl {
	public static class LayoutGroupExtensions {
		public static bool IsLayoutGroup(this UIElement element) => element is LayoutGroup;
	}
}
