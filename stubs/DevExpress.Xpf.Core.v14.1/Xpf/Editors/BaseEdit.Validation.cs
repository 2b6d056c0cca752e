// Stand-in for DevExpress (DevExpress.Xpf.Editors): whether an editor's value failed its validation, which 024's time
// dialogs check before saving.
namespace DevExpress.Xpf.Editors {
	public partial class BaseEdit {
		/// <summary>True when the handlers of Validate refuse the current value.</summary>
		public bool HasValidationError => !DoValidate();
	}
}
