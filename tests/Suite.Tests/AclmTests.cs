/*
 * Drives the local-mode detection end to end. Each test gets a freshly laid-out sandbox from
 * Installed and runs the AclmProbe program in it, or the sample form once. It then checks the
 * probe's progress and completion lines, the registry values under the ActiveCheck key, the XML
 * files under Home and the commands in the sandbox's call log. Lines picks output lines by prefix.
 * Collections counts logged hpasset.exe /silent /newcycle runs, which is how the first test tells
 * whether the machine facts were gathered again.
 */
using System.Diagnostics;
using System.IO;
using System.Linq;
using Xunit;

namespace Suite.Tests
{
    /// <summary>ACLM (007, 008, 009): the local detection through ActiveCheckManager, driven as the sample form drives it.</summary>
    public class AclmTests
    {
        /// <summary>
        /// Relative to the sandbox root: the sandbox indexer turns Home plus a file name into that
        /// file's path, and Write takes the same relative form.
        /// </summary>
        internal const string Home = "Program Files (x86)/MellaDor/CPSS/ActiveCheck/";
        internal const string ActiveCheck = @"HKLM\Software\MellaDor\CPSS\ActiveCheck";
        internal static readonly string Probe = Path.Combine(Sandbox.Root, "tests/AclmProbe/bin/Debug/AclmProbe.exe");

        /// <summary>
        /// Fails the calling test at once when the --layout run exits nonzero; the caller owns the
        /// returned sandbox and disposes it.
        /// </summary>
        internal static Sandbox Installed()
        {
            var sb = new Sandbox();
            Assert.Equal(0, sb.Run("--layout").Code);
            return sb;
        }

        /// <summary>
        /// Carriage returns are dropped first, so output with Windows line endings still splits
        /// into clean lines; matches keep their output order.
        /// </summary>
        internal static string[] Lines(string output, string prefix) =>
            output.Replace("\r", "").Split('\n').Where(l => l.StartsWith(prefix)).ToArray();

        internal static int Collections(Sandbox sb) => sb.Calls.Split('\n').Count(l => l.StartsWith("hpasset.exe /silent /newcycle"));

        [Fact]
        public void MachineFactsAreReadOnceAndStored()
        {
            using (var sb = Installed())
            {
                Assert.Equal(0, sb.Run(Probe, "None").Code);
                Assert.Equal("8A1", sb.Reg(ActiveCheck, "SysID"));
                Assert.Equal("TestLine", sb.Reg(ActiveCheck, "ProductLine"));
                Assert.Equal("64-bit", sb.Reg(ActiveCheck, "Architecture"));
                Assert.Equal("10", sb.Reg(ActiveCheck, "CpcMachineType"));
                Assert.Equal(1, Collections(sb));

                Assert.Equal(0, sb.Run(Probe, "None").Code);
                Assert.Equal(1, Collections(sb));
            }
        }

        [Fact]
        public void DetectRunsTheCyclesWithProgressAndWritesTheResults()
        {
            using (var sb = Installed())
            {
                // Both files feed ExclusionData.xml, which must end up holding the object entry
                // and the file entry.
                sb.Write(Home + "FilteredObjects.xml", "<FILTEREDOBJECTS><Object id=\"A\" /></FILTEREDOBJECTS>");
                sb.Write(Home + "ExclusionList.xml", "<EXCLUSIONLIST><File name=\"b.dll\" /></EXCLUSIONLIST>");

                var run = sb.Run(Probe, "DetectAsync");

                Assert.Equal(0, run.Code);
                Assert.Equal(new[] { "0", "0", "50", "50", "100", "100" }, Lines(run.Output, "progress ").Select(l => l.Split(' ')[1]));
                Assert.Equal("progress 0 [Collecting standard inventory] - Start detecting...", Lines(run.Output, "progress ")[0]);
                Assert.Equal("progress 100 [End of the process] - All steps completed", Lines(run.Output, "progress ").Last());
                Assert.Equal(new[] { "completed DetectAsync cancelled=False error=" }, Lines(run.Output, "completed "));
                Assert.Contains("<Manufacturer>HP</Manufacturer>", File.ReadAllText(sb[Home + "Hardware.xml"]));
                string issues = File.ReadAllText(sb[Home + "IssueResults.xml"]);
                Assert.Contains("<Issue id=\"LegacyOS\" result=\"NotDetected\" />", issues); // first cycle
                Assert.Contains("<Issue id=\"ConsumerSystem\" result=\"Detected\" />", issues); // second cycle, appended
                string exclusions = File.ReadAllText(sb[Home + "ExclusionData.xml"]);
                Assert.Contains("<Object id=\"A\" />", exclusions);
                Assert.Contains("<File name=\"b.dll\" />", exclusions);
                // After a full run the registry holds progress 100 and a false Cancel flag, and
                // the running lock file is gone.
                Assert.Equal("100", sb.Reg(ActiveCheck, "Progress"));
                Assert.Equal("false", sb.Reg(ActiveCheck, "Cancel"));
                Assert.False(File.Exists(sb[Home + "ACLMRunningLock.sem"]));
            }
        }

        [Fact]
        public void SyncDetectAndInventoryOnDemand()
        {
            using (var sb = Installed())
            {
                // a pair of backslashes separates folders in the configuration's paths
                File.WriteAllText(sb[Home + "Master.config"], File.ReadAllText(sb[Home + "Master.config"]).Replace("Inventory/SysID.ini", @"Inventory\\SysID.ini"));

                var run = sb.Run(Probe, "Detect");
                Assert.Equal(0, run.Code);
                Assert.Equal(new[] { "completed Detect cancelled=False error=" }, Lines(run.Output, "completed "));
                Assert.True(File.Exists(sb[Home + "SysID.xml"]));
                // The doubled backslash written into the configuration shows up as a single one in
                // the logged command line.
                Assert.Contains(@"ActiveCheck\Inventory\SysID.ini /xmloutlite", sb.Calls);

                // Calls HPAssetInventory directly with the ini and an output path outside Home;
                // the XML it writes must carry the system id.
                Assert.Equal(0, sb.Run(Probe, "HPAssetInventory", sb[Home + "Inventory/SysID.ini"], sb["inventory.xml"]).Code);
                Assert.Contains("<SystemID>fd</SystemID>", File.ReadAllText(sb["inventory.xml"]));
            }
        }

        [Fact]
        public void CancelEndsAsCancelledAndRestoresTheEarlierResults()
        {
            using (var sb = Installed())
            {
                sb.Write(Home + "IssueResults.xml", "<IssueResults><Issue id=\"Earlier\" result=\"Detected\" /></IssueResults>");

                // The probe cancels at the first progress whose details contain this text. No 100
                // progress may follow, the earlier IssueResults.xml must come back unchanged, and
                // Cancel must be reset to false.
                var run = sb.Run(Probe, "DetectAsync", "name: Detecting SysID");

                Assert.Equal(new[] { "completed DetectAsync cancelled=True error=" }, Lines(run.Output, "completed "));
                Assert.DoesNotContain("progress 100", run.Output);
                Assert.Equal("<IssueResults><Issue id=\"Earlier\" result=\"Detected\" /></IssueResults>", File.ReadAllText(sb[Home + "IssueResults.xml"]));
                Assert.Equal("false", sb.Reg(ActiveCheck, "Cancel"));
            }
            using (var sb = Installed()) // a cancel first seen between two cycles
            {
                sb.Write(Home + "IssueResults.xml", "<IssueResults><Issue id=\"Earlier\" result=\"Detected\" /></IssueResults>");

                // This text matches the detail reported as one cycle ends and the next begins.
                var run = sb.Run(Probe, "DetectAsync", "End Detecting - activeCheckCycle name: Collecting");

                Assert.Equal(new[] { "completed DetectAsync cancelled=True error=" }, Lines(run.Output, "completed "));
                Assert.Equal("<IssueResults><Issue id=\"Earlier\" result=\"Detected\" /></IssueResults>", File.ReadAllText(sb[Home + "IssueResults.xml"]));
            }
        }

        [Fact]
        public void TheSampleFormIsIdleAgainAfterADetectionWithNoCycles()
        {
            using (var sb = Installed())
            {
                // With an empty cycle collection each detection has no cycles to run; the second
                // press counts only if the form became idle again after the first.
                sb.Write(Home + "Master.config", "<ActiveCheckDetection><ActiveCheckCycleCollection /></ActiveCheckDetection>");
                var form = sb.Start("SampleACLMWinForm.exe");

                // press Detect, the first button, twice; then end the form
                const string presses = "w=$(timeout 60 xdotool search --sync --onlyvisible --name 'IXVEVO Active Check' | head -1); sleep 4; for i in 1 2; do xdotool mousemove --window $w 25 12 click 1; sleep 8; done; pkill -f SampleACLMWinForm.exe";
                // The script finds the form's window, clicks Detect at window offset 25,12 twice,
                // eight seconds apart, then kills the form; the test waits for the script and then
                // for the form.
                Process.Start(new ProcessStartInfo("bash", "-c \"" + presses + "\"") { UseShellExecute = false }).WaitForExit();
                form.Wait(60);

                Assert.Equal(3, sb.Calls.Split('\n').Count(l => l == "hpasset.exe /silent /persist /utf8")); // the machine facts, then two detections
            }
        }

        [Fact]
        public void ASecondJobIsRefusedWhileOneRuns()
        {
            using (var sb = Installed())
            {
                // The probe starts DetectAsync, waits 500 ms and tries DetectAsync again; the
                // refusal must be printed and only the first job may complete.
                var run = sb.Run(Probe, "DetectAsync", "busy");
                Assert.Contains("refused One IXVEVO Active Check Local Mode job already running.", run.Output);
                Assert.Single(Lines(run.Output, "completed "));
            }
        }
    }
}
