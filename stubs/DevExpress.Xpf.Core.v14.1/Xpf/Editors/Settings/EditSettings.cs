// Stand-in for DevExpress (DevExpress.Xpf.Editors.Settings): the editor settings that a grid column or bar item holds.
using System.Windows;
using DevExpress.Xpf.Editors;

namespace DevExpress.Xpf.Editors.Settings {
	public enum EditSettingsHorizontalAlignment { Default, Left, Right, Center, Stretch }

	public class BaseEditSettings : FrameworkContentElement {
		public static readonly DependencyProperty DisplayFormatProperty = DP.Reg<BaseEditSettings, string>("DisplayFormat");
		public static readonly DependencyProperty HorizontalContentAlignmentProperty = DP.Reg<BaseEditSettings, EditSettingsHorizontalAlignment>("HorizontalContentAlignment");

		public string DisplayFormat { get => (string)GetValue(DisplayFormatProperty); set => SetValue(DisplayFormatProperty, value); }
		public EditSettingsHorizontalAlignment HorizontalContentAlignment { get => (EditSettingsHorizontalAlignment)GetValue(HorizontalContentAlignmentProperty); set => SetValue(HorizontalContentAlignmentProperty, value); }
	}

	public class TextEditSettings : BaseEditSettings {
		public static readonly DependencyProperty MaskProperty = DP.Reg<TextEditSettings, string>("Mask");
		public static readonly DependencyProperty MaskTypeProperty = DP.Reg<TextEditSettings, MaskType>("MaskType");
		public static readonly DependencyProperty MaskUseAsDisplayFormatProperty = DP.Reg<TextEditSettings, bool>("MaskUseAsDisplayFormat");

		public string Mask { get => (string)GetValue(MaskProperty); set => SetValue(MaskProperty, value); }
		public MaskType MaskType { get => (MaskType)GetValue(MaskTypeProperty); set => SetValue(MaskTypeProperty, value); }
		public bool MaskUseAsDisplayFormat { get => (bool)GetValue(MaskUseAsDisplayFormatProperty); set => SetValue(MaskUseAsDisplayFormatProperty, value); }
	}

	public class ButtonEditSettings : TextEditSettings {
	}

	public class PopupBaseEditSettings : ButtonEditSettings {
	}

	public class DateEditSettings : PopupBaseEditSettings {
	}

	public class CheckEditSettings : BaseEditSettings {
	}

	public class ImageEditSettings : BaseEditSettings {
	}

	public class LookUpEditSettingsBase : PopupBaseEditSettings {
		public static readonly DependencyProperty ItemsSourceProperty = DP.Reg<LookUpEditSettingsBase, object>("ItemsSource");
		public static readonly DependencyProperty DisplayMemberProperty = DP.Reg<LookUpEditSettingsBase, string>("DisplayMember");
		public static readonly DependencyProperty ValueMemberProperty = DP.Reg<LookUpEditSettingsBase, string>("ValueMember");
		public static readonly DependencyProperty ImmediatePopupProperty = DP.Reg<LookUpEditSettingsBase, bool>("ImmediatePopup");

		public object ItemsSource { get => GetValue(ItemsSourceProperty); set => SetValue(ItemsSourceProperty, value); }
		public string DisplayMember { get => (string)GetValue(DisplayMemberProperty); set => SetValue(DisplayMemberProperty, value); }
		public string ValueMember { get => (string)GetValue(ValueMemberProperty); set => SetValue(ValueMemberProperty, value); }
		public bool ImmediatePopup { get => (bool)GetValue(ImmediatePopupProperty); set => SetValue(ImmediatePopupProperty, value); }
	}

	public class ComboBoxEditSettings : LookUpEditSettingsBase {
	}
}
