// Stand-in for the support application's update service (found by the touch-shell helper in the
// GAC folder): executeAppUpdatesStatus answers from $SANDBOX/appupdates. Its first line is the state,
// "opted-in", "busy" or anything else for not opted in (also when the file is missing); the other
// lines are the titles of the available updates.
using System;
using System.IO;
using System.Linq;

namespace HP.SupportAssistant
{
    public class AppUpdates
    {
        /// <summary>999 not opted in, 0 busy or no update, else the number of updates whose title holds a filter.</summary>
        public int executeAppUpdatesStatus(string[] filters)
        {
            string file = Path.Combine(Environment.GetEnvironmentVariable("SANDBOX") ?? ".", "appupdates");
            string[] lines = File.Exists(file) ? File.ReadAllLines(file) : new string[0];
            if (lines.Length == 0 || (lines[0] != "opted-in" && lines[0] != "busy")) return 999;
            if (lines[0] == "busy") return 0;
            return lines.Skip(1).Count(title => filters.Any(f => title.IndexOf(f, StringComparison.OrdinalIgnoreCase) >= 0));
        }
    }
}
