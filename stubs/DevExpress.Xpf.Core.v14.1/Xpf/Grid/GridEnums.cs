// Stand-in for DevExpress (DevExpress.Xpf.Grid): the enums of the grid's settings.
using System;

namespace DevExpress.Xpf.Grid {
	public enum MultiSelectMode { None, Row, MultipleRow, Cell }
	public enum AutoGenerateColumnsMode { None, AddNew, KeepOld, RemoveOld }
	public enum FixedStyle { None, Left, Right }
	public enum ColumnFilterMode { Value, DisplayText }
	public enum AutoFilterCondition { Default, Like, Equals, Contains }
	public enum UnboundExpressionMode { Default, Value, DisplayText }
	public enum GridViewNavigationStyle { Row, Cell, None }
	public enum ShowSearchPanelMode { Default, Always, Never }
	public enum SearchPanelFindMode { Default, Always, FindClick }
	public enum SearchStartedMode { Default, Timed, Immediately }
	public enum ShowFilterPanelMode { Default, ShowAlways, Never }
	public enum FilterButtonShowMode { Default, ShowAlways, ShowForFocusedColumn, ShowOnMouseOver }
	public enum BestFitMode { Default, AllRows, VisibleRows, DistinctValues, Smart }
	[Flags] public enum BestFitArea { None = 0, Header = 1, Rows = 2, TotalSummary = 4, All = 7 }
	public enum TableViewMultipleSelectionType { Default, Click, CheckBox }
	public enum GridValidationBehavior { Default, Instant, OnFocusLeave }
	public enum TreeDerivationMode { Selfreference, ChildNodesSelector, HierarchicalDataTemplate }
	public enum ConditionRule { None, Equal, NotEqual, Between, NotBetween, Less, Greater, GreaterOrEqual, LessOrEqual, Expression }
}
