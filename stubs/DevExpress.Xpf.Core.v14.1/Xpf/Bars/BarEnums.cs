// Stand-in for DevExpress (DevExpress.Xpf.Bars): the enums of bars and bar items.
using System;

namespace DevExpress.Xpf.Bars {
	public enum GlyphSize { Default, Small, Large, Custom }
	[Flags] public enum RibbonItemStyles { Default = 0, Large = 1, SmallWithText = 2, SmallWithoutText = 4, Small = SmallWithText, All = 7 }
	public enum BarContainerType { None, Top, Left, Right, Bottom, Floating, Default }
	public enum BarItemDisplayMode { Default, Content, ContentAndGlyph }
}
