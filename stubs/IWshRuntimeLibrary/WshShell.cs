// Stand-in for the Windows Script Host object model (IWshRuntimeLibrary): the shell object that makes
// shortcuts. A shortcut is written as a plain text file at the path asked for, one "Name=value" line per
// setting under a [Shortcut] header (not the binary shell-link format).
using System.IO;
using System.Text;

namespace IWshRuntimeLibrary
{
    public interface IWshShortcut
    {
        string TargetPath { get; set; }

        string IconLocation { get; set; }

        string Description { get; set; }

        void Save();
    }

    public class WshShellClass
    {
        /// <summary>Returns the shortcut at PathLink, to be filled in and saved.</summary>
        public object CreateShortcut(string PathLink)
        {
            return new WshShortcut(PathLink);
        }
    }

    internal sealed class WshShortcut : IWshShortcut
    {
        internal WshShortcut(string fullName)
        {
            FullName = fullName;
        }

        internal string FullName { get; private set; }

        public string TargetPath { get; set; } = string.Empty;

        public string IconLocation { get; set; } = string.Empty;

        public string Description { get; set; } = string.Empty;

        /// <summary>Writes the shortcut file; its folder must exist, as for the shell.</summary>
        public void Save()
        {
            StringBuilder text = new StringBuilder();
            text.Append("[Shortcut]\r\n");
            text.Append("TargetPath=").Append(TargetPath).Append("\r\n");
            text.Append("IconLocation=").Append(IconLocation).Append("\r\n");
            text.Append("Description=").Append(Description).Append("\r\n");
            File.WriteAllText(FullName, text.ToString(), Encoding.UTF8);
        }
    }
}
