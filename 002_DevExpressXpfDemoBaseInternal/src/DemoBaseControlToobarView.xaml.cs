/*
 * Code-behind for the toolbar's XAML view. Its constructor only loads the markup through
 * InitializeComponent.
 */
using System.Windows;
using System.Windows.Controls;
using DevExpress.DemoData.Helpers;

namespace DevExpress.Xpf.DemoBase.Internal {
    public partial class DemoBaseControlToobarView : DemoBaseControlPartView {
        public DemoBaseControlToobarView() {
            InitializeComponent();
        }
    }
}
