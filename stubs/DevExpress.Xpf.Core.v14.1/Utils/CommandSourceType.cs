// Stand-in for DevExpress (DevExpress.Utils.Commands): where a command came from.
namespace DevExpress.Utils.Commands {
	public enum CommandSourceType { Unknown, Mouse, Keyboard, Menu }
}
