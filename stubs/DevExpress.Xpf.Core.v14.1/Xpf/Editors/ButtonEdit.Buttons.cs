// Stand-in for DevExpress (DevExpress.Xpf.Editors): a button editor's buttons (024's client details window has an e-mail button).
using System.Collections.ObjectModel;
using System.Windows;

namespace DevExpress.Xpf.Editors {
	public partial class ButtonEdit {
		public ObservableCollection<ButtonInfo> Buttons { get; } = new ObservableCollection<ButtonInfo>();
	}

	/// <summary>One button of a button editor; clicking it raises Click.</summary>
	public class ButtonInfo : FrameworkContentElement {
		public static readonly DependencyProperty ContentProperty = DP.Reg<ButtonInfo, object>("Content");
		public static readonly DependencyProperty VisibilityProperty = DP.Reg<ButtonInfo, Visibility>("Visibility", Visibility.Visible);

		public object Content { get => GetValue(ContentProperty); set => SetValue(ContentProperty, value); }
		public Visibility Visibility { get => (Visibility)GetValue(VisibilityProperty); set => SetValue(VisibilityProperty, value); }

		public event RoutedEventHandler Click;

		public void RaiseClick() { Click?.Invoke(this, new RoutedEventArgs()); }
	}
}
