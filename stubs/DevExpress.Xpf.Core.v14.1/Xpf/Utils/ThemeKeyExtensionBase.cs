// Stand-in for DevExpress (DevExpress.Xpf.Utils.Themes): the base of the theme-key markup extensions,
// a resource key made of a theme-key enum value.
using System;
using System.Reflection;
using System.Windows;

namespace DevExpress.Xpf.Utils.Themes {
	public abstract class ThemeKeyExtensionBase<T> : ResourceKey {
		public T ResourceKey { get; set; }
		public string ThemeName { get; set; }
		public override Assembly Assembly => typeof(T).Assembly;
		public override object ProvideValue(IServiceProvider serviceProvider) { return this; }
		public override bool Equals(object obj) {
			return obj != null && obj.GetType() == GetType() && Equals(((ThemeKeyExtensionBase<T>)obj).ResourceKey, ResourceKey)
				&& ((ThemeKeyExtensionBase<T>)obj).ThemeName == ThemeName;
		}
		public override int GetHashCode() { return GetType().GetHashCode() ^ ResourceKey.GetHashCode(); }
		public override string ToString() { return GetType().Name + "." + ResourceKey; }
	}
}
