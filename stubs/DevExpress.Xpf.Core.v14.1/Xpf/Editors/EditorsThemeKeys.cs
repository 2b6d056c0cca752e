// Stand-in for DevExpress (DevExpress.Xpf.Editors.Themes): theme keys of the editors.
using DevExpress.Xpf.Utils.Themes;

namespace DevExpress.Xpf.Editors.Themes {
	public enum EditorsThemeKeys { InplaceBaseEditBackground }

	public class EditorsThemeKeyExtension : ThemeKeyExtensionBase<EditorsThemeKeys> {
	}
}
