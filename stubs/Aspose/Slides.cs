// Stand-in for Aspose.Slides (a presentation engine, not rebuilt): its licence, which it refuses, and a
// Presentation that loads a file and keeps its bytes; it saves only in the format it loaded (no conversion).
using System;
using System.IO;

namespace Aspose.Slides {
	public sealed class License {
		public void SetLicense(Stream stream) { LicenceRefusal.Refuse("Aspose.Slides", stream); }
	}

	public class Presentation : IDisposable {
		private readonly byte[] mData;
		private readonly string msFormat;

		public Presentation(string file) {
			mData = DocumentBytes.Read(file);
			msFormat = DocumentBytes.FormatOf(file);
		}

		public void Save(string fname, Export.SaveFormat format) {
			DocumentBytes.Write(mData, msFormat, format.ToString().ToLowerInvariant(), fname);
		}

		public void Dispose() { }
	}
}

namespace Aspose.Slides.Export {
	public enum SaveFormat { Html }
}
