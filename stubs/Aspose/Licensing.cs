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
			if (data == null) throw new NotSupportedException("This document was built in memory; the stand-in has no renderer to write it.");
			if (!string.Equals(sourceFormat, targetFormat, StringComparison.OrdinalIgnoreCase))
				throw new NotSupportedException("Conversion from " + sourceFormat + " to " + targetFormat + " needs the document engine, which this stand-in does not hold.");
			File.WriteAllBytes(path, data);
		}

		internal static void Write(byte[] data, string sourceFormat, string targetFormat, Stream stream) {
			if (data == null) throw new NotSupportedException("This document was built in memory; the stand-in has no renderer to write it.");
			if (!string.Equals(sourceFormat, targetFormat, StringComparison.OrdinalIgnoreCase))
				throw new NotSupportedException("Conversion from " + sourceFormat + " to " + targetFormat + " needs the document engine, which this stand-in does not hold.");
			stream.Write(data, 0, data.Length);
		}
	}
}
