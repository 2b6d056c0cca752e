// Stand-in for DevExpress (DevExpress.Xpf.Core): the splash screen service. The splash window is
// shown on the calling thread (not on a thread of its own) and closed through its ISplashScreen.
using System.Windows;

namespace DevExpress.Xpf.Core {
	public static class DXSplashScreen {
		static Window splash;

		public static bool IsActive { get { return splash != null; } }

		public static void Show<T>() where T : Window, new() {
			if (splash != null) return;
			splash = new T();
			splash.Show();
		}

		public static void Close() {
			if (splash == null) return;
			Window closing = splash;
			splash = null;
			ISplashScreen screen = closing as ISplashScreen;
			if (screen != null) screen.CloseSplashScreen(); else closing.Close();
		}
	}
}
