// Stand-in for the dtSearch text-retrieval engine that KHDTSearch wraps (outside code that cannot be
// had here). Plain work only: an "index" is a folder, its documents are the text files under it
// (.txt, .log, .ini, .csv, .xml, .htm, .html), searched by word with no stored index, no stemming
// and no fuzziness; any other format cannot be read.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;

namespace dtSearch.Engine {
	internal static class IndexFolder {
		static readonly string[] Readable = { ".txt", ".log", ".ini", ".csv", ".xml", ".htm", ".html" };

		internal static bool CanRead(string file) => Readable.Contains(Path.GetExtension(file).ToLowerInvariant());

		internal static IEnumerable<string> Documents(string index) {
			if (string.IsNullOrEmpty(index) || !Directory.Exists(index)) return Enumerable.Empty<string>();
			return Directory.EnumerateFiles(index, "*", SearchOption.AllDirectories).Where(CanRead);
		}

		/// <summary>The text of a readable document; tags are dropped from HTML and XML.</summary>
		internal static string Text(string file) {
			string text = File.ReadAllText(file);
			string ext = Path.GetExtension(file).ToLowerInvariant();
			if (ext == ".htm" || ext == ".html" || ext == ".xml") text = System.Net.WebUtility.HtmlDecode(Regex.Replace(text, "<[^>]*>", " "));
			return text;
		}

		internal static IEnumerable<string> Words(string text) =>
			Regex.Matches(text, @"[\p{L}\p{N}_']+").Cast<Match>().Select(m => m.Value);

		/// <summary>A pattern with * and ? wildcards as a whole-word, case-blind expression.</summary>
		internal static Regex WordPattern(string pattern) =>
			new Regex("^" + Regex.Escape(pattern).Replace(@"\*", ".*").Replace(@"\?", ".") + "$", RegexOptions.IgnoreCase);
	}
}
