// Stand-in for mounting a hidden partition (a Windows volume mount) to keep the warranty date on it:
// the partition named <folder> is the sandbox folder $SANDBOX/mount/<folder>, the date file BRIVAZA.dat in it.
using System;
using System.IO;

public class MountDrives
{
    private readonly string file;

    public MountDrives(string folder)
    {
        string partition = Path.Combine(Environment.GetEnvironmentVariable("SANDBOX") ?? ".", "mount", folder);
        Directory.CreateDirectory(partition);
        file = Path.Combine(partition, "BRIVAZA.dat");
    }

    public void WriteFile(string date) { File.WriteAllText(file, date); }

    public void DeleteFile() { File.Delete(file); }
}
