// Stand-in for DevExpress (DevExpress.Data.Filtering): filter criteria, held as their text.
namespace DevExpress.Data.Filtering {
	public class CriteriaOperator {
		readonly string text;
		protected CriteriaOperator(string text) { this.text = text; }
		public static CriteriaOperator Parse(string criteria, params object[] parameters) {
			return string.IsNullOrEmpty(criteria) ? null : new CriteriaOperator(criteria);
		}
		public static string ToString(CriteriaOperator criteria) { return ReferenceEquals(criteria, null) ? string.Empty : criteria.text; }
		public override string ToString() { return text; }
	}

	/// <summary>The criterion that a property equals a value: [Property] = 'value'.</summary>
	public class BinaryOperator : CriteriaOperator {
		public BinaryOperator(string propertyName, object value) : base(Format(propertyName, value)) { PropertyName = propertyName; Value = value; }
		public string PropertyName { get; }
		public object Value { get; }
		static string Format(string propertyName, object value) {
			string operand = value is string text ? "'" + text.Replace("'", "''") + "'" : System.Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture);
			return "[" + propertyName + "] = " + operand;
		}
	}

	public enum FilterCondition { Default, Contains, StartsWith, Like, Equals }
}
