// Stand-in for the Aspose document engines (not rebuilt): what every stand-in document shares, the
// bytes it was loaded from and their format.
using System;
using System.IO;

namespace Aspose {
	// What every stand-in document shares: the bytes it was loaded from and their format.
	// There is no conversion engine, so a document saves only in the format it was loaded in.
	internal static class DocumentBytes {
		internal static byte[] Read(string path) {
			if (string.IsNullOrEmpty(path)) throw new ArgumentException("No file name given.", "path");
			return File.ReadAllBytes(path);
		}

		internal static byte[] Read(Stream stream) {
			if (stream == null) throw new ArgumentNullException("stream");
			if (stream.CanSeek) stream.Position = 0;
			using (MemoryStream oCopy = new MemoryStream()) {
				stream.CopyTo(oCopy);
				return oCopy.ToArray();
			}
		}

		internal static string FormatOf(string path) {
			string sExtension = Path.GetExtension(path ?? string.Empty);
			return string.IsNullOrEmpty(sExtension) ? string.Empty : sExtension.Substring(1).ToLowerInvariant();
		}

		internal static void Write(byte[] data, string sourceFormat, string targetFormat, string path) {
			CheckSavable(data, sourceFormat, targetFormat);
			File.WriteAllBytes(path, data);
		}

		internal static void Write(byte[] data, string sourceFormat, string targetFormat, Stream stream) {
			CheckSavable(data, sourceFormat, targetFormat);
			stream.Write(data, 0, data.Length);
		}

		private static void CheckSavable(byte[] data, string sourceFormat, string targetFormat) {
			if (data == null) throw new NotSupportedException("This document was built in memory; the stand-in has no renderer to write it.");
			if (!string.Equals(sourceFormat, targetFormat, StringComparison.OrdinalIgnoreCase))
				throw new NotSupportedException("Conversion from " + sourceFormat + " to " + targetFormat + " needs the document engine, which this stand-in does not hold.");
		}
	}
}
