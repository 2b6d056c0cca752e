// Stand-in for Aspose.Pdf pages and their layout members (a PDF engine, not rebuilt): pages keep
// the paragraphs added to them; nothing here lays them out or draws them.
using System;
using System.Collections;
using System.Collections.Generic;

namespace Aspose.Pdf {
	public enum Rotation { None, on90, on180, on270 }

	// Pages are numbered from 1, as the callers index them.
	public class PageCollection : IEnumerable<Page> {
		private readonly Document moOwner;
		private readonly List<Page> moPages = new List<Page>();
		private bool mbChanged;

		internal PageCollection(Document owner) { moOwner = owner; }

		public int Count { get { return moPages.Count; } }

		public Page this[int index] { get { return moPages[index - 1]; } }

		public Page Add() {
			Page oPage = new Page(moOwner);
			moPages.Add(oPage);
			mbChanged = true;
			return oPage;
		}

		public void Add(PageCollection pages) {
			moPages.AddRange(pages.moPages);
			mbChanged = true;
		}

		internal void AddLoaded(Page page) { moPages.Add(page); }

		// True while the document still holds just the pages it was loaded with, unchanged.
		internal bool IsAsLoaded {
			get {
				if (mbChanged) return false;
				foreach (Page oPage in moPages)
					if (oPage.Paragraphs.Count > 0) return false;
				return true;
			}
		}

		public IEnumerator<Page> GetEnumerator() { return moPages.GetEnumerator(); }
		IEnumerator IEnumerable.GetEnumerator() { return moPages.GetEnumerator(); }
	}

	public class Page : IDisposable {
		internal Page(Document owner) {
			Owner = owner;
			Rotate = Rotation.None;
			PageInfo = new PageInfo();
			Paragraphs = new Paragraphs();
		}

		internal Document Owner { get; private set; }
		public Rotation Rotate { get; set; }
		public PageInfo PageInfo { get; private set; }
		public Paragraphs Paragraphs { get; private set; }

		public Rectangle GetPageRect(bool considerRotation) {
			bool bTurned = considerRotation && (Rotate == Rotation.on90 || Rotate == Rotation.on270);
			return bTurned ? new Rectangle(0, 0, PageInfo.Height, PageInfo.Width) : new Rectangle(0, 0, PageInfo.Width, PageInfo.Height);
		}

		public void Dispose() { }
	}

	// An A4 page in points.
	public class PageInfo {
		public PageInfo() {
			Width = 595;
			Height = 842;
			Margin = new MarginInfo();
		}
		public double Width { get; set; }
		public double Height { get; set; }
		public MarginInfo Margin { get; set; }
	}

	public class MarginInfo {
		public MarginInfo() { }
		public MarginInfo(double left, double bottom, double right, double top) {
			Left = left; Bottom = bottom; Right = right; Top = top;
		}
		public double Left { get; set; }
		public double Right { get; set; }
		public double Top { get; set; }
		public double Bottom { get; set; }
	}

	public class Rectangle {
		public Rectangle(double llx, double lly, double urx, double ury) {
			LLX = llx; LLY = lly; URX = urx; URY = ury;
		}
		public double LLX { get; private set; }
		public double LLY { get; private set; }
		public double URX { get; private set; }
		public double URY { get; private set; }
		public double Width { get { return URX - LLX; } }
		public double Height { get { return URY - LLY; } }
	}

	public enum HorizontalAlignment { Left, Right }

	public abstract class BaseParagraph {
		public HorizontalAlignment HorizontalAlignment { get; set; }
	}

	// Indexed from 0, as the callers read the last one added.
	public class Paragraphs : IEnumerable<BaseParagraph> {
		private readonly List<BaseParagraph> moItems = new List<BaseParagraph>();
		public int Count { get { return moItems.Count; } }
		public BaseParagraph this[int index] { get { return moItems[index]; } }
		public void Add(BaseParagraph paragraph) { moItems.Add(paragraph); }
		public IEnumerator<BaseParagraph> GetEnumerator() { return moItems.GetEnumerator(); }
		IEnumerator IEnumerable.GetEnumerator() { return moItems.GetEnumerator(); }
	}

	public class FloatingBox : BaseParagraph {
		public FloatingBox() { Paragraphs = new Paragraphs(); }
		public double Left { get; set; }
		public double Top { get; set; }
		public double Width { get; set; }
		public double Height { get; set; }
		public Color BackgroundColor { get; set; }
		public MarginInfo Padding { get; set; }
		public Paragraphs Paragraphs { get; private set; }
	}

	public class Image : BaseParagraph {
		public System.IO.Stream ImageStream { get; set; }
	}

	public sealed class Color {
		private Color(System.Drawing.Color color) { Value = color; }
		internal System.Drawing.Color Value { get; private set; }
		public static Color White { get { return new Color(System.Drawing.Color.White); } }
		public static Color FromRgb(System.Drawing.Color color) { return new Color(color); }
	}
}
