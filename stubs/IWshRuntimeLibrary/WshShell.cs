// Stand-in for the Windows Script Host COM library (IWshRuntimeLibrary), which does not exist
// here: WshShell.CreateShortcut and the shortcut members that JMT sets. Save writes a plain text
// shortcut file, one "Name=value" line for each member, in place of a Windows .lnk file.
using System.IO;

namespace IWshRuntimeLibrary
{
    public interface IWshShortcut
    {
        string FullName { get; }
        string TargetPath { get; set; }
        string Arguments { get; set; }
        string WorkingDirectory { get; set; }
        string IconLocation { get; set; }
        string Description { get; set; }
        void Save();
    }

    public class WshShell
    {
        public object CreateShortcut(string PathLink)
        {
            return new WshShortcut(PathLink);
        }
    }

    internal class WshShortcut : IWshShortcut
    {
        public WshShortcut(string fullName)
        {
            FullName = fullName;
        }

        public string FullName { get; private set; }
        public string TargetPath { get; set; }
        public string Arguments { get; set; }
        public string WorkingDirectory { get; set; }
        public string IconLocation { get; set; }
        public string Description { get; set; }

        public void Save()
        {
            File.WriteAllText(FullName,
                "TargetPath=" + TargetPath + "\r\n" +
                "Arguments=" + Arguments + "\r\n" +
                "WorkingDirectory=" + WorkingDirectory + "\r\n" +
                "IconLocation=" + IconLocation + "\r\n" +
                "Description=" + Description + "\r\n");
        }
    }
}
