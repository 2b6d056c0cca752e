// Stand-in for DevExpress (DevExpress.Xpf.Editors): the popup editors' opened event, which 024's know-your-client form
// handles on the lookups it builds.
using System.Windows;

namespace DevExpress.Xpf.Editors {
	public partial class PopupBaseEdit {
		public event RoutedEventHandler PopupOpened;

		protected override void OnPropertyChanged(DependencyPropertyChangedEventArgs e) {
			base.OnPropertyChanged(e);
			if (e.Property == IsPopupOpenProperty && (bool)e.NewValue) PopupOpened?.Invoke(this, new RoutedEventArgs());
		}
	}
}
