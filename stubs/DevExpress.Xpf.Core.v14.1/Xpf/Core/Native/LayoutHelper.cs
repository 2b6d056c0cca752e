// Stand-in for DevExpress (DevExpress.Xpf.Core.Native): finding the nearest ancestor of a type, which 024's list boxes use
// to find the item under the mouse.
using System.Windows;
using System.Windows.Media;

namespace DevExpress.Xpf.Core.Native {
	public static class LayoutHelper {
		/// <summary>The element itself if it is a T, else its nearest visual (or logical) ancestor that is; null if none.</summary>
		public static T FindParentObject<T>(DependencyObject child) where T : class {
			DependencyObject current = child;
			while (current != null) {
				if (current is T found) return found;
				current = current is Visual || current is System.Windows.Media.Media3D.Visual3D
					? VisualTreeHelper.GetParent(current)
					: LogicalTreeHelper.GetParent(current);
			}
			return null;
		}
	}
}
