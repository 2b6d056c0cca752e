// Stand-in for DevExpress (DevExpress.Xpf.Core): the interface of a splash screen window.
namespace DevExpress.Xpf.Core {
	public interface ISplashScreen {
		void Progress(double value);
		void CloseSplashScreen();
		void SetProgressState(bool isIndeterminate);
	}
}
