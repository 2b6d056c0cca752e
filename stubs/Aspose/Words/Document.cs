// Stand-in for Aspose.Words (a word-processing engine, not rebuilt): Document loads a file or stream
// and keeps its bytes; it saves only in the format it loaded (no conversion, no page layout).
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace Aspose.Words {
	public sealed class License {
		public void SetLicense(Stream stream) { LicenceRefusal.Refuse("Aspose.Words", stream); }
	}

	public enum SaveFormat { Pdf, Html, Docx }

	public enum LoadFormat { Auto, Html }

	public class LoadOptions {
		public LoadFormat LoadFormat { get; set; }
	}

	public abstract class Node { }

	// A loaded document is not parsed, so it has no child nodes.
	public abstract class CompositeNode : Node, IEnumerable<Node> {
		private readonly List<Node> moChildren = new List<Node>();
		public IEnumerator<Node> GetEnumerator() { return moChildren.GetEnumerator(); }
		IEnumerator IEnumerable.GetEnumerator() { return moChildren.GetEnumerator(); }
	}

	public class Document : CompositeNode {
		private readonly byte[] mData;
		private readonly string msFormat;
		private readonly StringBuilder moBuiltText = new StringBuilder();

		public Document() {
			CompatibilityOptions = new Settings.CompatibilityOptions();
			LayoutOptions = new Layout.LayoutOptions();
		}

		public Document(string fileName) : this() {
			mData = DocumentBytes.Read(fileName);
			msFormat = DocumentBytes.FormatOf(fileName);
		}

		public Document(Stream stream, LoadOptions loadOptions) : this() {
			mData = DocumentBytes.Read(stream);
			msFormat = loadOptions != null && loadOptions.LoadFormat == LoadFormat.Html ? "html" : string.Empty;
		}

		public Settings.CompatibilityOptions CompatibilityOptions { get; private set; }
		public Layout.LayoutOptions LayoutOptions { get; private set; }

		// No layout engine: a document with any content counts as one page.
		public int PageCount { get { return (mData != null && mData.Length > 0) || moBuiltText.Length > 0 ? 1 : 0; } }

		internal StringBuilder BuiltText { get { return moBuiltText; } }

		public void Save(string fileName, SaveFormat saveFormat) {
			DocumentBytes.Write(moBuiltText.Length == 0 ? mData : null, msFormat, saveFormat.ToString().ToLowerInvariant(), fileName);
		}

		public void Save(string fileName, Saving.SaveOptions saveOptions) {
			DocumentBytes.Write(moBuiltText.Length == 0 ? mData : null, msFormat, saveOptions.Format, fileName);
		}
	}
}

namespace Aspose.Words.Settings {
	public enum MsWordVersion { Word2016 }

	public class CompatibilityOptions {
		public MsWordVersion? OptimizedFor { get; private set; }
		public void OptimizeFor(MsWordVersion version) { OptimizedFor = version; }
	}
}

namespace Aspose.Words.Saving {
	public enum OoxmlCompliance { Iso29500_2008_Transitional }

	public abstract class SaveOptions {
		internal abstract string Format { get; }
	}

	public class OoxmlSaveOptions : SaveOptions {
		public OoxmlCompliance Compliance { get; set; }
		internal override string Format { get { return "docx"; } }
	}
}

namespace Aspose.Words.Layout {
	public class LayoutOptions {
		public LayoutOptions() { RevisionOptions = new RevisionOptions(); }
		public RevisionOptions RevisionOptions { get; private set; }
	}

	public class RevisionOptions {
		public RevisionOptions() {
			ShowRevisionBars = true;
			ShowRevisionMarks = true;
		}
		public bool ShowRevisionBars { get; set; }
		public bool ShowRevisionMarks { get; set; }
	}
}
