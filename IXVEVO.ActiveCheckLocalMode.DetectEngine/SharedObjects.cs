/*
 * Deserializes the detection configuration with XmlSerializer into classes of public fields, then
 * rewrites in place the file paths of every inventory run and of each cycle's issue detection run
 * before returning the same object. Each cycle holds any number of inventory runs and at most one
 * issue detection run, which may be absent.
 */
using System.Collections.Generic;
using System.IO;
using System.Xml.Serialization;

namespace IXVEVO.ActiveCheckLocalMode.SharedObjects
{
    /// <summary>
    /// Reads Master.config: the detection cycles, each with its inventory runs and its issue
    /// detection run. Relative paths in it are taken from the folder of Master.config.
    /// </summary>
    public static class ActiveCheckParser
    {
        public static ActiveCheckDetection ParseMasterConfiguration(string path)
        {
            ActiveCheckDetection detection;
            using (StreamReader reader = new StreamReader(path))
            {
                detection = (ActiveCheckDetection)new XmlSerializer(typeof(ActiveCheckDetection)).Deserialize(reader);
            }
            // GetFullPath comes first so that a relative path to the configuration still gives an
            // absolute folder.
            string home = Path.GetDirectoryName(Path.GetFullPath(path));
            foreach (ActiveCheckCycle cycle in detection.ActiveCheckCycleCollection)
            {
                foreach (HPAssetRun run in cycle.HPAssetRunCollection)
                {
                    run.InputINIFile = Rooted(home, run.InputINIFile);
                    run.ResultFile = Rooted(home, run.ResultFile);
                }
                // A cycle with no issue detection element keeps a null run and is skipped.
                if (cycle.HPDObjectRun != null)
                {
                    cycle.HPDObjectRun.InputIssueListFile = Rooted(home, cycle.HPDObjectRun.InputIssueListFile);
                    cycle.HPDObjectRun.ResultIssueResultFile = Rooted(home, cycle.HPDObjectRun.ResultIssueResultFile);
                }
            }
            return detection;
        }

        private static string Rooted(string home, string file)
        {
            // Path.Combine returns the second argument unchanged when it is rooted: with home
            // C:\cfg, "in.ini" becomes C:\cfg\in.ini while "D:\in.ini" stays as it is. Null and
            // empty values are kept as they are, since Combine would throw on null and turn ""
            // into the folder itself.
            return string.IsNullOrEmpty(file) ? file : Path.Combine(home, file);
        }
    }

    public class ActiveCheckDetection
    {
        public List<ActiveCheckCycle> ActiveCheckCycleCollection = new List<ActiveCheckCycle>();
    }

    public class ActiveCheckCycle
    {
        public string Name;
        public List<HPAssetRun> HPAssetRunCollection = new List<HPAssetRun>();
        public HPDObjectRun HPDObjectRun;
    }

    public enum HPAssetRunTypes
    {
        HPHW,
        Software
    }

    public class HPAssetRun
    {
        public HPAssetRunTypes Type;
        public string InputINIFile;
        public string ResultFile;
    }

    public class HPDObjectRun
    {
        public string InputIssueListFile;
        public string ResultIssueResultFile;
        public bool Append;
    }
}
