// Stand-in for DevExpress (DevExpress.Xpf.Docking): saving and restoring a dock layout (the width and height of each
// named item, in an XML file), and the events of an item resized or moved, which 024's My Overview joins.
using System.Collections.Generic;
using System.Globalization;
using System.Windows;
using System.Xml.Linq;
using DevExpress.Xpf.Docking.Base;

namespace DevExpress.Xpf.Docking {
	public partial class DockLayoutManager {
		public event LayoutItemSizeChangedEventHandler LayoutItemSizeChanged;
		public event LayoutItemMovedEventHandler LayoutItemMoved;

		public void SaveLayoutToXml(string path) {
			var root = new XElement("Layout");
			foreach (BaseLayoutItem item in NamedItems())
				root.Add(new XElement("Item", new XAttribute("Name", item.Name),
					new XAttribute("ItemWidth", Length(item.ItemWidth)), new XAttribute("ItemHeight", Length(item.ItemHeight))));
			root.Save(path);
		}

		public void RestoreLayoutFromXml(string path) {
			var saved = new Dictionary<string, XElement>();
			foreach (XElement element in XElement.Load(path).Elements("Item")) saved[(string)element.Attribute("Name")] = element;
			foreach (BaseLayoutItem item in NamedItems()) {
				if (!saved.TryGetValue(item.Name, out XElement element)) continue;
				item.ItemWidth = Length((string)element.Attribute("ItemWidth"));
				item.ItemHeight = Length((string)element.Attribute("ItemHeight"));
			}
		}

		/// <summary>Sets the width or height of an item and raises LayoutItemSizeChanged.</summary>
		public void ResizeItem(BaseLayoutItem item, bool width, GridLength value) {
			GridLength previous = width ? item.ItemWidth : item.ItemHeight;
			if (width) item.ItemWidth = value; else item.ItemHeight = value;
			LayoutItemSizeChanged?.Invoke(this, new LayoutItemSizeChangedEventArgs(item, width, value, previous));
		}

		/// <summary>Moves an item to the index of another in the root group and raises LayoutItemMoved.</summary>
		public void MoveItem(BaseLayoutItem item, BaseLayoutItem target) {
			if (LayoutRoot == null || !LayoutRoot.Items.Contains(target)) return;
			LayoutRoot.Items.Remove(item);
			LayoutRoot.Items.Insert(LayoutRoot.Items.IndexOf(target), item);
			LayoutItemMoved?.Invoke(this, new LayoutItemMovedEventArgs(item, target));
		}

		IEnumerable<BaseLayoutItem> NamedItems() {
			var pending = new Stack<BaseLayoutItem>();
			if (LayoutRoot != null) pending.Push(LayoutRoot);
			while (pending.Count > 0) {
				BaseLayoutItem item = pending.Pop();
				if (!string.IsNullOrEmpty(item.Name)) yield return item;
				if (item is LayoutGroup group) foreach (BaseLayoutItem child in group.Items) pending.Push(child);
			}
		}

		static string Length(GridLength length) { return length.Value.ToString(CultureInfo.InvariantCulture) + "|" + length.GridUnitType; }
		static GridLength Length(string text) {
			string[] parts = (text ?? "1|Star").Split('|');
			return new GridLength(double.Parse(parts[0], CultureInfo.InvariantCulture), (GridUnitType)System.Enum.Parse(typeof(GridUnitType), parts[1]));
		}
	}
}
