// Stand-in for the dtSearch engine's search job (see IndexFolder.cs): the request is a boolean
// expression over the document's words. "or" joins alternatives; "and" (also "andany", "to", w/N or
// no word at all) joins terms that must all match; "not" leaves out documents that match what follows
// it ("lease not mortgage"); brackets group. "Field contains (x)" tests x against the document's words,
// as a folder holds no fields. A term matches a word of the document (* and ? are wildcards); an
// operator standing where a term should ("(lease) and (or) and (mortgage)") asks nothing.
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
			tokens = Regex.Matches(Request ?? "", @"[()]|(?i:w/\d+)|[\p{L}\p{N}_'*?]+").Cast<Match>().Select(m => m.Value).ToList();
			position = 0;
			Func<string[], bool> request = null;
			while (position < tokens.Count) {
				request = Join(request, Any(), (a, b) => a && b);
				position++; // past a ")" with no "(" before it
			}
			if (request == null) return;
			foreach (string index in IndexesToSearch) {
				foreach (string file in IndexFolder.Documents(index)) {
					string[] words;
					try { words = IndexFolder.Words(IndexFolder.Text(file)).ToArray(); } catch { continue; }
					if (!request(words)) continue;
					if (MaxFilesToRetrieve > 0 && Results.Count >= MaxFilesToRetrieve) { MaxFilesExceeded = true; return; }
					Results.Add(file);
				}
			}
		}

		List<string> tokens;
		int position;

		bool At(string word) => position < tokens.Count && tokens[position].Equals(word, StringComparison.OrdinalIgnoreCase);

		/// <summary>Joins two tests; a missing one (null) asks nothing, so the other stands alone.</summary>
		static Func<string[], bool> Join(Func<string[], bool> a, Func<string[], bool> b, Func<bool, bool, bool> how) =>
			a == null ? b : b == null ? a : words => how(a(words), b(words));

		/// <summary>Alternatives joined by "or".</summary>
		Func<string[], bool> Any() {
			var test = All();
			while (At("or")) { position++; test = Join(test, All(), (a, b) => a || b); }
			return test;
		}

		/// <summary>Terms that must all match, up to an "or" or a closing bracket.</summary>
		Func<string[], bool> All() {
			Func<string[], bool> test = null;
			while (position < tokens.Count && !At("or") && !At(")")) {
				if (At("and") || At("andany") || At("to") || Regex.IsMatch(tokens[position], @"^(?i:w/\d+)$")) { position++; continue; }
				test = Join(test, One(), (a, b) => a && b);
			}
			return test;
		}

		/// <summary>A term, "not" and what follows it, a bracketed group, or a field's "contains" and its value.</summary>
		Func<string[], bool> One() {
			string token = tokens[position++];
			if (token.Equals("not", StringComparison.OrdinalIgnoreCase)) {
				var inner = position < tokens.Count && !At(")") && !At("or") ? One() : null;
				return inner == null ? null : (Func<string[], bool>)(words => !inner(words));
			}
			if (token == "(") {
				var group = Any();
				if (At(")")) position++;
				return group;
			}
			if (At("contains")) {
				position++;
				return position < tokens.Count && !At(")") && !At("or") ? One() : null;
			}
			if (Operators.Contains(token.ToLowerInvariant()) || token.Trim('*', '?').Length == 0) return null;
			var pattern = IndexFolder.WordPattern(token);
			return words => words.Any(w => pattern.IsMatch(w));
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
