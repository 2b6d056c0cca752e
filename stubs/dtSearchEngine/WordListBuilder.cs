// Stand-in for the dtSearch engine's word list (see IndexFolder.cs): the distinct words of the
// index folder's documents that match a pattern, in alphabetical order.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace dtSearch.Engine {
	public class WordListBuilder : IDisposable {
		string index;
		List<string> words = new List<string>();

		public bool OpenIndex(string indexPath) {
			if (string.IsNullOrEmpty(indexPath) || !Directory.Exists(indexPath)) return false;
			index = indexPath;
			return true;
		}

		public int ListMatchingWords(string pattern, int maxWords) {
			var regex = IndexFolder.WordPattern(pattern ?? "");
			var found = new SortedSet<string>(StringComparer.OrdinalIgnoreCase);
			foreach (string file in IndexFolder.Documents(index)) {
				try { foreach (string w in IndexFolder.Words(IndexFolder.Text(file))) if (regex.IsMatch(w)) found.Add(w.ToLowerInvariant()); } catch { }
			}
			words = found.Take(maxWords > 0 ? maxWords : int.MaxValue).ToList();
			return words.Count;
		}

		public int Count => words.Count;
		public string GetNthWord(int n) => n >= 0 && n < words.Count ? words[n] : "";
		public void Dispose() { }
	}
}
