// Stand-in for Aspose.Pdf.Text (a PDF engine, not rebuilt): text fragments and their state, and a
// font lookup over the fonts installed on this machine.
using System;
using System.Drawing.Text;

namespace Aspose.Pdf.Text {
	public class TextFragment : BaseParagraph {
		public TextFragment(string text) {
			Text = text;
			TextState = new TextFragmentState();
		}
		public string Text { get; set; }
		public TextFragmentState TextState { get; private set; }
	}

	public class TextFragmentState {
		public TextFragmentState() { FontSize = 12; }
		public Font Font { get; set; }
		public float FontSize { get; set; }
		public Color BackgroundColor { get; set; }
		public Color ForegroundColor { get; set; }
	}

	public class Font {
		internal Font(string name) { FontName = name; }
		public string FontName { get; private set; }
	}

	public static class FontRepository {
		// Finds an installed font family by name; throws when there is none.
		public static Font FindFont(string fontName) {
			using (InstalledFontCollection oFonts = new InstalledFontCollection()) {
				foreach (System.Drawing.FontFamily oFamily in oFonts.Families)
					if (string.Equals(oFamily.Name, fontName, StringComparison.OrdinalIgnoreCase)) return new Font(oFamily.Name);
			}
			throw new ArgumentException("Font " + fontName + " was not found.", "fontName");
		}
	}

	public class TextBuilder { }
}
