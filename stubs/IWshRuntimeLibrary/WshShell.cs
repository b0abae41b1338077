// Stand-in for the Windows Script Host object model (COM IWshRuntimeLibrary): CreateShortcut gives a
// shortcut whose Save() writes the shortcut file; with no shell link format here, the file is text,
// one "Property=value" line each.
using System.IO;

namespace IWshRuntimeLibrary
{
    public interface IWshShortcut
    {
        string TargetPath { get; set; }
        string Arguments { get; set; }
        string Description { get; set; }
        string WorkingDirectory { get; set; }
        string Hotkey { get; set; }
        string IconLocation { get; set; }
        void Save();
    }

    public class WshShellClass
    {
        public object CreateShortcut(string pathLink) { return new Shortcut(pathLink); }

        private class Shortcut : IWshShortcut
        {
            private readonly string path;
            public Shortcut(string path) { this.path = path; }
            public string TargetPath { get; set; }
            public string Arguments { get; set; }
            public string Description { get; set; }
            public string WorkingDirectory { get; set; }
            public string Hotkey { get; set; }
            public string IconLocation { get; set; }

            public void Save()
            {
                File.WriteAllLines(path, new[] { "TargetPath=" + TargetPath, "Arguments=" + Arguments, "Description=" + Description,
                    "WorkingDirectory=" + WorkingDirectory, "Hotkey=" + Hotkey, "IconLocation=" + IconLocation });
            }
        }
    }
}
