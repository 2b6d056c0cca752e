// Stand-in for the licence classes of the Aspose libraries: there is no licence server and no key
// here, so every SetLicense refuses; the callers' own licence steps stay in force.
using System;
using System.IO;

namespace Aspose {
	internal static class LicenceRefusal {
		internal static void Refuse(string product, Stream stream) {
			throw new InvalidOperationException(product + " licence refused: this build holds no licence for it.");
		}
	}
}
