/*
 * Code-behind for a part view whose constructor only loads its XAML-defined layout.
 */
using System.Windows;
namespace DevExpress.Xpf.DemoBase.Internal {
    public partial class DemoBaseControlTutorialPageView : DemoBaseControlPartView {
        public DemoBaseControlTutorialPageView() {
            // Builds the visual tree from the paired XAML markup.
            InitializeComponent();
        }
    }
}
