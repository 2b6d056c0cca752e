// Stand-in for the MoonPdfLib PDF viewer control, which no package registry serves. Plain state
// only: OpenFile checks that the file is a PDF and asks for a password when it is encrypted; the
// pages are not rendered (no PDF renderer in the stand-in).
using System;
using System.IO;
using System.Text;
using System.Windows.Controls;

namespace MoonPdfLib {
	public enum PageRowDisplayType { SinglePageRow, ContinuousPageRows }

	public class MoonPdfPanel : UserControl {
		public PageRowDisplayType PageRowDisplay { get; set; } = PageRowDisplayType.SinglePageRow;
		public string CurrentFile { get; private set; }

		public void OpenFile(string pdfFilename, string password = null) {
			byte[] bytes = File.ReadAllBytes(pdfFilename);
			string text = Encoding.ASCII.GetString(bytes);
			if (!text.StartsWith("%PDF")) throw new InvalidDataException(pdfFilename + " is not a PDF document");
			if (text.Contains("/Encrypt") && string.IsNullOrEmpty(password)) throw new MuPdf.MissingOrInvalidPdfPasswordException();
			CurrentFile = pdfFilename;
		}
	}
}

namespace MoonPdfLib.MuPdf {
	public class MissingOrInvalidPdfPasswordException : Exception {
		public MissingOrInvalidPdfPasswordException() : base("The PDF document needs a password") { }
	}
}
