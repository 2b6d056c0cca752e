// Stand-in for DevExpress (DevExpress.Xpf.Core): the themed window, a plain WPF Window here.
using System.Windows;

namespace DevExpress.Xpf.Core {
	public class DXWindow : Window {
	}
}
