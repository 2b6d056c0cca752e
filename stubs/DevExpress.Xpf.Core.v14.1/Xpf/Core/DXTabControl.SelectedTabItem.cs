// Stand-in for DevExpress (DevExpress.Xpf.Core): the tab item selected, whose name 024's know-your-client page reads.
namespace DevExpress.Xpf.Core {
	public partial class DXTabControl {
		public DXTabItem SelectedTabItem => SelectedItem as DXTabItem;
	}
}
