// Stand-in for DevExpress (DevExpress.Data.Filtering): a filter criterion, held as its text.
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

	public enum FilterCondition { Default, Contains, StartsWith, Like, Equals }
}
