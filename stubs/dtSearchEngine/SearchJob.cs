// Stand-in for the dtSearch engine's search job (see IndexFolder.cs): every term of the request
// that is not an operator or a field name must match a word of the document.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;

namespace dtSearch.Engine {
	public class SearchJob : IDisposable {
		static readonly string[] Operators = { "and", "or", "not", "contains", "to", "andany" };

		public List<string> IndexesToSearch { get; } = new List<string>();
		public string Request { get; set; } = "";
		public int MaxFilesToRetrieve { get; set; } = 0;
		public SearchResults Results { get; private set; } = new SearchResults();
		/// <summary>True when more documents matched than MaxFilesToRetrieve.</summary>
		public bool MaxFilesExceeded { get; private set; }

		public void Execute() {
			Results = new SearchResults();
			MaxFilesExceeded = false;
			var terms = new List<Regex>();
			var tokens = Regex.Matches(Request ?? "", @"[\p{L}\p{N}_'*?]+").Cast<Match>().ToList();
			for (int i = 0; i < tokens.Count; i++) {
				string token = tokens[i].Value;
				if (Operators.Contains(token.ToLowerInvariant())) continue;
				if (i + 1 < tokens.Count && tokens[i + 1].Value.Equals("contains", StringComparison.OrdinalIgnoreCase)) continue;
				if (Regex.IsMatch(token, @"^w/\d+$")) continue;
				if (token.Trim('*', '?').Length == 0) continue;
				terms.Add(IndexFolder.WordPattern(token));
			}
			if (terms.Count == 0) return;
			foreach (string index in IndexesToSearch) {
				foreach (string file in IndexFolder.Documents(index)) {
					string[] words;
					try { words = IndexFolder.Words(IndexFolder.Text(file)).ToArray(); } catch { continue; }
					if (!terms.All(t => words.Any(w => t.IsMatch(w)))) continue;
					if (MaxFilesToRetrieve > 0 && Results.Count >= MaxFilesToRetrieve) { MaxFilesExceeded = true; return; }
					Results.Add(file);
				}
			}
		}

		public void Dispose() { }
	}

	public class SearchResults {
		readonly List<string> files = new List<string>();
		int current = -1;

		internal void Add(string file) => files.Add(file);
		public int Count => files.Count;
		public bool GetNthDoc(int n) { if (n < 0 || n >= files.Count) return false; current = n; return true; }
		public string DocName => current < 0 ? "" : files[current];
		public string DocTitle => current < 0 ? "" : Path.GetFileNameWithoutExtension(files[current]);
		public DateTime DocModifiedDate => current < 0 ? DateTime.MinValue : File.GetLastWriteTime(files[current]);
	}
}
