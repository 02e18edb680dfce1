// Stand-in for Windows Script Host's WshShell (no COM here): the special folders are the user's
// ~/Desktop and ~/.config/autostart, and a shortcut is a small text file naming its target.
using System;
using System.IO;

namespace IWshRuntimeLibrary
{
    public class WshShell
    {
        public WshSpecialFolders SpecialFolders { get; } = new WshSpecialFolders();

        /// <summary>
        /// Any path is accepted here, whereas Windows Script Host's CreateShortcut raises an error
        /// for a name that does not end in .lnk or .url.
        /// </summary>
        public object CreateShortcut(string PathLink)
        {
            return new WshShortcut(PathLink);
        }
    }

    public class WshSpecialFolders
    {
        public object Item(ref object Index)
        {
            string home = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile);
            string folder;
            switch (Index?.ToString())
            {
                case "Desktop":
                    folder = Path.Combine(home, "Desktop");
                    break;
                case "Startup":
                    folder = Path.Combine(home, ".config", "autostart");
                    break;
                default:
                    return "";
            }
            Directory.CreateDirectory(folder);
            return folder;
        }
    }

    public class WshShortcut : IWshShortcut
    {
        public WshShortcut(string fullName)
        {
            FullName = fullName;
        }

        public string FullName { get; }
        public string Description { get; set; } = "";
        public string Hotkey { get; set; } = "";
        public string TargetPath { get; set; } = "";

        public void Save()
        {
            File.WriteAllText(FullName, "[Shortcut]\nTargetPath=" + TargetPath + "\nDescription=" + Description + "\nHotkey=" + Hotkey + "\n");
        }
    }
}
