// Stand-in for DevExpress (DevExpress.Xpf.Core): the markup extension that names an image of DevExpress's image library.
// The stand-in has no image library, so the image is blank (null).
using System;
using System.Windows.Markup;

namespace DevExpress.Xpf.Core {
	public class DXImageExtension : MarkupExtension {
		public DXImageExtension() { }
		public DXImageExtension(string image) { Image = image; }
		public string Image { get; set; }
		public override object ProvideValue(IServiceProvider serviceProvider) { return null; }
	}
}
