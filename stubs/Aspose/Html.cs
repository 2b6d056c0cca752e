// Stand-in for Aspose.Html (an HTML engine, not rebuilt): only its licence, which it refuses.
using System.IO;

namespace Aspose.Html {
	public sealed class License {
		public void SetLicense(Stream stream) { LicenceRefusal.Refuse("Aspose.Html", stream); }
	}
}
