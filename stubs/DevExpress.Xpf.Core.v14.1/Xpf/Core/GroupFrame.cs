// Stand-in for DevExpress (DevExpress.Xpf.Core): the group frame, a header over content.
using System.Windows.Controls;

namespace DevExpress.Xpf.Core {
	public class GroupFrame : HeaderedContentControl {
	}
}
