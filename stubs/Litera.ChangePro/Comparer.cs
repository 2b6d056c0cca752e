// Stand-in for the outside document-compare product that KHLitera drives (it cannot be had here).
// Plain work only: the text of the two documents (Word .docx paragraphs, or the file read as text)
// is compared line by line through the DiffPlex package, and the result is written as an RTF
// redline: deleted lines struck through in red, inserted lines underlined in blue.
using System;
using System.IO;
using System.IO.Packaging;
using System.Text;
using System.Xml;
using DiffPlex.DiffBuilder;
using DiffPlex.DiffBuilder.Model;

namespace Litera.ChangePro {
	public class Comparer : IDisposable {
		/// <summary>0 when the last compare wrote its result; 1 when a document is missing, 2 when it could not be read or written.</summary>
		public int LastError { get; private set; }

		public bool Compare(string originalFile, string modifiedFile, string resultFile) {
			LastError = 0;
			if (!File.Exists(originalFile) || !File.Exists(modifiedFile)) { LastError = 1; return false; }
			try {
				var model = InlineDiffBuilder.Instance.BuildDiffModel(Text(originalFile), Text(modifiedFile), false);
				var rtf = new StringBuilder(@"{\rtf1\ansi\deff0{\fonttbl{\f0 Arial;}}{\colortbl;\red192\green0\blue0;\red0\green0\blue192;}\f0\fs20 ");
				foreach (DiffPiece line in model.Lines) {
					string text = Escape(line.Text ?? "");
					if (line.Type == ChangeType.Deleted) rtf.Append(@"{\cf1\strike ").Append(text).Append("}");
					else if (line.Type == ChangeType.Inserted) rtf.Append(@"{\cf2\ul ").Append(text).Append("}");
					else rtf.Append(text);
					rtf.Append(@"\par ");
				}
				rtf.Append("}");
				File.WriteAllText(resultFile, rtf.ToString(), Encoding.ASCII);
				return true;
			} catch {
				LastError = 2;
				return false;
			}
		}

		static string Text(string file) {
			string ext = Path.GetExtension(file).ToLowerInvariant();
			if (ext != ".docx" && ext != ".docm") return File.ReadAllText(file);
			var text = new StringBuilder();
			using (Package package = Package.Open(file, FileMode.Open, FileAccess.Read)) {
				var xml = new XmlDocument { XmlResolver = null };
				using (Stream s = package.GetPart(new Uri("/word/document.xml", UriKind.Relative)).GetStream(FileMode.Open, FileAccess.Read)) xml.Load(s);
				var ns = new XmlNamespaceManager(xml.NameTable);
				ns.AddNamespace("w", "http://schemas.openxmlformats.org/wordprocessingml/2006/main");
				foreach (XmlElement p in xml.SelectNodes("//w:p", ns)) {
					foreach (XmlElement t in p.SelectNodes(".//w:t", ns)) text.Append(t.InnerText);
					text.Append('\n');
				}
			}
			return text.ToString();
		}

		static string Escape(string text) {
			var sb = new StringBuilder();
			foreach (char c in text) {
				if (c == '\\' || c == '{' || c == '}') sb.Append('\\').Append(c);
				else if (c > 127) sb.Append(@"\u").Append((int)c).Append('?');
				else sb.Append(c);
			}
			return sb.ToString();
		}

		public void Dispose() { }
	}
}
