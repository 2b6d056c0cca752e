// Stand-in for DevExpress (DevExpress.Xpf.Editors): whether the editor's value fails its validation, as DorreRa's set-up dialogs read it.
namespace DevExpress.Xpf.Editors {
	public partial class BaseEdit {
		/// <summary>True while the handlers of Validate find the edit value invalid.</summary>
		public bool HasValidationError => !DoValidate();
	}
}
