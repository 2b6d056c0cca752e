// Stand-in for Aspose.Slides (a presentation engine, not rebuilt): only its licence, which it refuses.
using System.IO;

namespace Aspose.Slides {
	public sealed class License {
		public void SetLicense(Stream stream) { LicenceRefusal.Refuse("Aspose.Slides", stream); }
	}
}
