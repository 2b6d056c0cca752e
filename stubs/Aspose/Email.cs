// Stand-in for Aspose.Email (a mail-format engine, not rebuilt): MailMessage loads a .msg or .eml
// file and keeps its bytes; it saves only in the format it loaded (no conversion to HTML).
using System;
using System.IO;

namespace Aspose.Email {
	public sealed class License {
		public void SetLicense(Stream stream) { LicenceRefusal.Refuse("Aspose.Email", stream); }
	}

	[Flags]
	public enum HtmlFormatOptions {
		None = 0,
		WriteHeader = 1,
		WriteCompleteEmailAddress = 2,
		RenderCalendarEvent = 4
	}

	public enum MailMessageSaveType { HtmlFormat }

	public abstract class SaveOptions {
		internal abstract string Format { get; }
	}

	public class HtmlSaveOptions : SaveOptions {
		public HtmlFormatOptions HtmlFormatOptions { get; set; }
		public MailMessageSaveType MailMessageSaveType { get; set; }
		internal override string Format { get { return "html"; } }
	}

	public class MailMessage : IDisposable {
		private readonly byte[] mData;
		private readonly string msFormat;

		private MailMessage(byte[] data, string format) {
			mData = data;
			msFormat = format;
		}

		public static MailMessage Load(string filePath) {
			return new MailMessage(DocumentBytes.Read(filePath), DocumentBytes.FormatOf(filePath));
		}

		public void Save(Stream stream, SaveOptions options) {
			DocumentBytes.Write(mData, msFormat, options.Format, stream);
		}

		public void Dispose() { }
	}
}
