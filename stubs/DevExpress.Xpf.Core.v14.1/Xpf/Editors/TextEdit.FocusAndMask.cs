// Stand-in for DevExpress (DevExpress.Xpf.Editors): the text editor's focus and mask options that DorreRa's maintenance entry form sets.
namespace DevExpress.Xpf.Editors {
	public partial class TextEdit {
		public bool SelectAllOnGotFocus { get; set; } = true;
		public char MaskPlaceHolder { get; set; } = '_';
	}
}
