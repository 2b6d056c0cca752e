// Stand-in for DevExpress (DevExpress.Xpf.Editors): the style settings that choose an editor's look.
using System.Windows;

namespace DevExpress.Xpf.Editors {
	public class BaseEditStyleSettings : DependencyObject {
	}

	public class TextEditStyleSettings : BaseEditStyleSettings {
	}

	public class ComboBoxStyleSettings : BaseEditStyleSettings {
	}

	public class CheckedComboBoxStyleSettings : ComboBoxStyleSettings {
	}
}
