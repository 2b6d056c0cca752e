// Stand-in for Aspose.Pdf (a PDF engine, not rebuilt): Document loads a file or stream and keeps
// its bytes; its pages are counted from the PDF's page objects. It saves only what it loaded, in
// the format it loaded (no conversion, no rendering of added content, no encryption).
using System;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;

namespace Aspose.Pdf {
	public sealed class License {
		public void SetLicense(Stream stream) { LicenceRefusal.Refuse("Aspose.Pdf", stream); }
	}

	public enum SaveFormat { Pdf, DocX, Html }

	public enum Permissions { }

	public enum CryptoAlgorithm { AESx256 }

	public class Document : IDisposable {
		private readonly byte[] mData;
		private readonly string msFormat = "pdf";
		private readonly PageCollection moPages;

		public Document() {
			moPages = new PageCollection(this);
		}

		public Document(string filename) : this(DocumentBytes.Read(filename), "pdf") { }

		public Document(string filename, string password) : this(DocumentBytes.Read(filename), "pdf") {
			Password = password;
		}

		public Document(string filename, LoadOptions options) : this(DocumentBytes.Read(filename), FormatOf(options)) { }

		public Document(Stream input, LoadOptions options) : this(DocumentBytes.Read(input), FormatOf(options)) { }

		private Document(byte[] data, string format) {
			mData = data;
			msFormat = format;
			moPages = new PageCollection(this);
			int nPages = format == "pdf" ? CountPages(data) : 1;
			for (int n = 0; n < nPages; n++) moPages.AddLoaded(new Page(this));
		}

		internal string Password { get; private set; }

		public PageCollection Pages { get { return moPages; } }

		public void Encrypt(string userPassword, string ownerPassword, Permissions permissions, CryptoAlgorithm cryptoAlgorithm) {
			throw new NotSupportedException("PDF encryption needs the PDF engine, which this stand-in does not hold.");
		}

		public void Save(string outputFileName) {
			Save(outputFileName, SaveFormat.Pdf);
		}

		public void Save(string outputFileName, SaveFormat format) {
			DocumentBytes.Write(moPages.IsAsLoaded ? mData : null, msFormat, format.ToString().ToLowerInvariant(), outputFileName);
		}

		public void Dispose() { }

		private static string FormatOf(LoadOptions options) {
			if (options is HtmlLoadOptions) return "html";
			if (options is XpsLoadOptions) return "xps";
			return "pdf";
		}

		// Page objects of an uncompressed PDF; a file that hides them in object streams counts as one page.
		private static int CountPages(byte[] data) {
			if (data == null || data.Length == 0) return 0;
			string sText = Encoding.GetEncoding(28591).GetString(data);
			int nPages = Regex.Matches(sText, @"/Type\s*/Page(?![A-Za-z])").Count;
			return nPages > 0 ? nPages : 1;
		}
	}

	public class LoadOptions { }

	public class HtmlLoadOptions : LoadOptions {
		public HtmlLoadOptions(string basePath) { BasePath = basePath; }
		public string BasePath { get; private set; }
	}

	public class XpsLoadOptions : LoadOptions { }
}
