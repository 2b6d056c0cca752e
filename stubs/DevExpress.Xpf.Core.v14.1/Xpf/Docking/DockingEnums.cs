// Stand-in for DevExpress (DevExpress.Xpf.Docking): the enums of the dock layout.
namespace DevExpress.Xpf.Docking {
	public enum ClosePageButtonShowMode { Default, InAllTabPageHeaders, InActiveTabPageHeader, InActiveTabPageAndTabControlHeader, InAllTabPagesAndTabControlHeader, InTabControlHeader, NoWhere }
	public enum FloatingMode { Window, Desktop }
	public enum CaptionLocation { Default, Left, Top, Right, Bottom }
}
