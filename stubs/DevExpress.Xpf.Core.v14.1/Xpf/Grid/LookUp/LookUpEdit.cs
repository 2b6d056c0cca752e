// Stand-in for DevExpress (DevExpress.Xpf.Grid.LookUp): the lookup editor whose popup is a grid, its settings and style settings.
using System.Windows;
using DevExpress.Xpf.Editors;
using DevExpress.Xpf.Editors.Settings;

namespace DevExpress.Xpf.Grid.LookUp {
	public partial class LookUpEdit : LookUpEditBase {
		public static readonly DependencyProperty AutoPopulateColumnsProperty = DP.Reg<LookUpEdit, bool>("AutoPopulateColumns", true);
		public static readonly DependencyProperty IsPopupAutoWidthProperty = DP.Reg<LookUpEdit, bool>("IsPopupAutoWidth", true);
		public static readonly DependencyProperty ForceLoadPopupProperty = DP.Reg<LookUpEdit, bool>("ForceLoadPopup");

		public bool AutoPopulateColumns { get => (bool)GetValue(AutoPopulateColumnsProperty); set => SetValue(AutoPopulateColumnsProperty, value); }
		public bool IsPopupAutoWidth { get => (bool)GetValue(IsPopupAutoWidthProperty); set => SetValue(IsPopupAutoWidthProperty, value); }
		public bool ForceLoadPopup { get => (bool)GetValue(ForceLoadPopupProperty); set => SetValue(ForceLoadPopupProperty, value); }

		/// <summary>The grid of the popup, made when first asked for.</summary>
		public GridControl GetGridControl() { return grid ?? (grid = new GridControl { ItemsSource = ItemsSource, View = new TableView() }); }
		GridControl grid;
	}

	public class LookUpEditSettings : LookUpEditSettingsBase {
		public static readonly DependencyProperty AutoPopulateColumnsProperty = DP.Reg<LookUpEditSettings, bool>("AutoPopulateColumns", true);
		public bool AutoPopulateColumns { get => (bool)GetValue(AutoPopulateColumnsProperty); set => SetValue(AutoPopulateColumnsProperty, value); }
	}

	public class LookUpEditStyleSettings : BaseEditStyleSettings {
	}

	public class SearchLookUpEditStyleSettings : LookUpEditStyleSettings {
	}
}
