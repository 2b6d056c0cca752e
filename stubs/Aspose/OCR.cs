// Stand-in for Aspose.OCR (a text-recognition engine, not rebuilt): the engine takes its image and
// settings, and Process refuses, as there is no recognition engine here.
using System;
using System.IO;

namespace Aspose.OCR {
	public sealed class License {
		public void SetLicense(Stream stream) { LicenceRefusal.Refuse("Aspose.OCR", stream); }
	}

	public enum ImageStreamFormat { Jpg = 3 }

	public class ImageStream {
		private ImageStream(byte[] data) { Data = data; }

		internal byte[] Data { get; private set; }

		public static ImageStream FromFile(string fileName) {
			return new ImageStream(DocumentBytes.Read(fileName));
		}

		public static ImageStream FromStream(Stream stream, ImageStreamFormat imageFormat) {
			return new ImageStream(DocumentBytes.Read(stream));
		}
	}

	public class OcrConfig {
		public bool DetectTextRegions { get; set; }
		public bool DetectReadingOrder { get; set; }
		public bool RemoveNonText { get; set; }
		public void ClearRecognitionBlocks() { }
	}

	public class OcrEngine : IDisposable {
		public OcrEngine() {
			Config = new OcrConfig();
			Text = string.Empty;
		}

		public OcrConfig Config { get; private set; }
		public ImageStream Image { get; set; }
		public string Text { get; private set; }

		public void ClearNotifies() { }

		public bool Process() {
			if (Image == null) throw new InvalidOperationException("No image was given to the OCR engine.");
			throw new NotSupportedException("Text recognition needs the OCR engine, which this stand-in does not hold.");
		}

		public void Dispose() { }
	}
}
