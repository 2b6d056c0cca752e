// Stand-in for DevExpress (DevExpress.Xpf.Grid.Themes): theme keys of the grid's column headers.
using DevExpress.Xpf.Utils.Themes;

namespace DevExpress.Xpf.Grid.Themes {
	public enum GridColumnHeaderThemeKeys { BorderBackground_Normal }

	public class GridColumnHeaderThemeKeyExtension : ThemeKeyExtensionBase<GridColumnHeaderThemeKeys> {
	}
}
