// Stand-in for DevExpress (DevExpress.Xpf.Grid): a conditional format of a view: a rule on a field and the format it applies.
using System.Windows;
using System.Windows.Markup;
using DevExpress.Xpf.Core.ConditionalFormatting;

namespace DevExpress.Xpf.Grid {
	public abstract class FormatConditionBase : FrameworkContentElement {
		public static readonly DependencyProperty FieldNameProperty = DP.Reg<FormatConditionBase, string>("FieldName");
		public static readonly DependencyProperty ExpressionProperty = DP.Reg<FormatConditionBase, string>("Expression");
		public static readonly DependencyProperty ApplyToRowProperty = DP.Reg<FormatConditionBase, bool>("ApplyToRow");

		public string FieldName { get => (string)GetValue(FieldNameProperty); set => SetValue(FieldNameProperty, value); }
		public string Expression { get => (string)GetValue(ExpressionProperty); set => SetValue(ExpressionProperty, value); }
		public bool ApplyToRow { get => (bool)GetValue(ApplyToRowProperty); set => SetValue(ApplyToRowProperty, value); }
	}

	[ContentProperty("Format")]
	public class FormatCondition : FormatConditionBase {
		public static readonly DependencyProperty ValueRuleProperty = DP.Reg<FormatCondition, ConditionRule>("ValueRule");
		public static readonly DependencyProperty ConditionProperty = DP.Reg<FormatCondition, ConditionRule>("Condition");
		public static readonly DependencyProperty Value1Property = DP.Reg<FormatCondition, object>("Value1");
		public static readonly DependencyProperty Value2Property = DP.Reg<FormatCondition, object>("Value2");
		public static readonly DependencyProperty FormatProperty = DP.Reg<FormatCondition, Format>("Format");

		public ConditionRule ValueRule { get => (ConditionRule)GetValue(ValueRuleProperty); set => SetValue(ValueRuleProperty, value); }
		public ConditionRule Condition { get => (ConditionRule)GetValue(ConditionProperty); set => SetValue(ConditionProperty, value); }
		public object Value1 { get => GetValue(Value1Property); set => SetValue(Value1Property, value); }
		public object Value2 { get => GetValue(Value2Property); set => SetValue(Value2Property, value); }
		public Format Format { get => (Format)GetValue(FormatProperty); set => SetValue(FormatProperty, value); }
	}
}
