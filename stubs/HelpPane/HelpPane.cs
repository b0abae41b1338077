// Stand-in for the Windows Help pane (COM HelpPane.HxHelpPaneClass): DisplayTask records the
// topic it is asked to show in $SANDBOX/calls.log.
using System;
using System.IO;

namespace HelpPane
{
    public class HxHelpPaneClass
    {
        public void DisplayTask(string url)
        {
            File.AppendAllText(Path.Combine(Environment.GetEnvironmentVariable("SANDBOX") ?? ".", "calls.log"), "HelpPane.DisplayTask " + url + "\n");
        }
    }
}
