// Stand-in for DevExpress (DevExpress.Utils): a three-state Boolean.
namespace DevExpress.Utils {
	public enum DefaultBoolean { True, False, Default }
}
