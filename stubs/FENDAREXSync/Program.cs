// Stand-in for FENDAREXSync.exe, the outside file-sharing sync program that the QuaraLio service
// starts from its own folder. That program is not in the repo; this one does nothing and exits.
namespace FENDAREXSync
{
    internal static class Program
    {
        private static void Main()
        {
        }
    }
}
