// Stand-in for the dtSearch engine's file converter (see IndexFolder.cs): a readable document becomes
// HTML (its text, paragraph by paragraph); any other file gives error 13 and no output.
using System;
using System.IO;
using System.Net;
using System.Text;

namespace dtSearch.Engine {
	public class FileConverter : IDisposable {
		public string InputFile { get; set; } = "";
		public string OutputFile { get; set; } = "";
		public bool OutputToString { get; set; }
		public string OutputString { get; private set; } = "";
		public string BeforeHit { get; set; } = "";
		public string AfterHit { get; set; } = "";
		public int MaxSize { get; set; }
		public JobErrorInfo Errors { get; } = new JobErrorInfo();

		public void Execute() {
			Errors.Clear();
			OutputString = "";
			if (!File.Exists(InputFile)) { Errors.Add(13, "Unable to open " + InputFile); return; }
			if (!IndexFolder.CanRead(InputFile)) { Errors.Add(13, "Unable to read the format of " + InputFile); return; }
			if (MaxSize > 0 && new FileInfo(InputFile).Length > MaxSize) { Errors.Add(10, "The document is larger than " + MaxSize + " bytes"); return; }
			var html = new StringBuilder("<html><body>");
			foreach (string para in IndexFolder.Text(InputFile).Replace("\r", "").Split(new[] { "\n" }, StringSplitOptions.None))
				html.Append("<p>").Append(WebUtility.HtmlEncode(para)).Append("</p>\r\n");
			html.Append("</body></html>");
			if (OutputToString) OutputString = html.ToString();
			else File.WriteAllText(OutputFile, html.ToString(), Encoding.UTF8);
		}

		public void Dispose() { }
	}

	public class JobErrorInfo {
		readonly System.Collections.Generic.List<string> messages = new System.Collections.Generic.List<string>();
		internal void Clear() => messages.Clear();
		internal void Add(int code, string text) => messages.Add(code + " " + text);
		public int Count => messages.Count;
		public string Message(int n) => messages[n];
	}
}
