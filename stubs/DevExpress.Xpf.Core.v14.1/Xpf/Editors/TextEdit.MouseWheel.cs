// Stand-in for DevExpress (DevExpress.Xpf.Editors): whether the mouse wheel spins a text editor's value, which 024's
// know-your-client form turns off on the editors it builds.
namespace DevExpress.Xpf.Editors {
	public partial class TextEdit {
		public bool AllowSpinOnMouseWheel { get; set; } = true;
	}
}
