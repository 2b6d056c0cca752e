// Stand-in for Aspose.Cells (a spreadsheet engine, not rebuilt): Workbook loads a file and keeps its
// bytes; it saves only in the format it loaded (no conversion).
using System;
using System.IO;

namespace Aspose.Cells {
	public sealed class License {
		public void SetLicense(Stream stream) { LicenceRefusal.Refuse("Aspose.Cells", stream); }
	}

	public enum SaveFormat { Pdf, Html }

	public class Workbook : IDisposable {
		private readonly byte[] mData;
		private readonly string msFormat;

		public Workbook(string file) {
			mData = DocumentBytes.Read(file);
			msFormat = DocumentBytes.FormatOf(file);
			Worksheets = new WorksheetCollection(mData.Length > 0 ? 1 : 0);
		}

		public WorksheetCollection Worksheets { get; private set; }

		public void Save(string fileName, SaveFormat saveFormat) {
			DocumentBytes.Write(mData, msFormat, saveFormat.ToString().ToLowerInvariant(), fileName);
		}

		public void Dispose() { }
	}

	// The workbook is not parsed: a loaded file counts as one sheet.
	public class WorksheetCollection {
		internal WorksheetCollection(int count) { Count = count; }
		public int Count { get; private set; }
	}
}
