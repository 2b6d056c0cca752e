// Part of the stand-in for DevExpress: registers the dependency properties of the stand-in's classes.
using System.Windows;

namespace DevExpress {
	internal static class DP {
		public static DependencyProperty Reg<TOwner, T>(string name, T defaultValue = default(T), PropertyChangedCallback changed = null) {
			return DependencyProperty.Register(name, typeof(T), typeof(TOwner), new FrameworkPropertyMetadata(defaultValue, changed));
		}
		public static DependencyProperty TwoWay<TOwner, T>(string name, T defaultValue = default(T), PropertyChangedCallback changed = null) {
			return DependencyProperty.Register(name, typeof(T), typeof(TOwner),
				new FrameworkPropertyMetadata(defaultValue, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, changed));
		}
		public static DependencyProperty Att<TOwner, T>(string name, T defaultValue = default(T)) {
			return DependencyProperty.RegisterAttached(name, typeof(T), typeof(TOwner), new FrameworkPropertyMetadata(defaultValue));
		}
	}
}
