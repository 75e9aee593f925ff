// STAND-IN: the Windows Script Host shell object "WScript.Shell" (COM, IWshRuntimeLibrary) for a
// machine without it: the members the shortcut installer calls. SpecialFolders gives this
// machine's folders; a shortcut is saved as a text file (freedesktop link entry) at the given path.
using System;
using System.IO;
using System.Runtime.InteropServices;

namespace IWshRuntimeLibrary
{
    public interface IWshCollection
    {
        object Item(ref object Index);
    }

    public interface IWshShortcut
    {
        string TargetPath { get; set; }
        string Description { get; set; }
        void Save();
    }

    public interface IWshShell3
    {
        IWshCollection SpecialFolders { get; }
        object CreateShortcut(string PathLink);
    }

    public interface WshShell : IWshShell3
    {
    }

    [ComVisible(true), ProgId("WScript.Shell")]
    public class WshShellClass : WshShell
    {
        public IWshCollection SpecialFolders
        {
            get { return new Folders(); }
        }

        public object CreateShortcut(string PathLink)
        {
            return new Shortcut(PathLink);
        }

        private class Folders : IWshCollection
        {
            /// <summary>
            /// "AllUsersDesktop" or "Desktop"; a folder this machine lacks throws.
            /// </summary>
            public object Item(ref object Index)
            {
                string folder = Environment.GetFolderPath("AllUsersDesktop".Equals(Index)
                    ? Environment.SpecialFolder.CommonDesktopDirectory
                    : Environment.SpecialFolder.DesktopDirectory);
                if (folder.Length == 0) throw new ArgumentException("No such folder on this machine: " + Index);
                return folder;
            }
        }

        private class Shortcut : IWshShortcut
        {
            private readonly string _path;

            public Shortcut(string path)
            {
                _path = path;
            }

            public string TargetPath { get; set; }
            public string Description { get; set; }

            public void Save()
            {
                Directory.CreateDirectory(Path.GetDirectoryName(_path));
                File.WriteAllText(_path, string.Format("[Desktop Entry]\nType=Link\nName={0}\nComment={1}\nURL={2}\n",
                    Path.GetFileNameWithoutExtension(_path), Description, TargetPath));
            }
        }
    }
}
