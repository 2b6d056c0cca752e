// Stand-in for DevExpress (DevExpress.Xpf.Editors.Validation): the event data of an editor's validation.
using System.Windows;

namespace DevExpress.Xpf.Editors.Validation {
	public delegate void ValidationEventHandler(object sender, ValidationEventArgs e);

	public class ValidationEventArgs : RoutedEventArgs {
		public ValidationEventArgs(object value) { Value = value; IsValid = true; }
		public object Value { get; }
		public bool IsValid { get; set; }
		public object ErrorContent { get; set; }
	}
}
