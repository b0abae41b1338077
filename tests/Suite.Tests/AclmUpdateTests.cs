/*
 * Runs the ACLM update engine through the probe. Each test starts from the shared ACLM
 * installation and adds a served tree under srv. It points the CPSS ServerName value at that tree,
 * runs one probe command, and then checks the probe's "progress" and "completed" lines and the
 * files left behind. Every served file carries a marker: a comment inside each issue list, a
 * trailing "; served" line on the inis, "# served" on the collectors. The markers let each
 * assertion tell a served copy from the installed one.
 */
using System.IO;
using System.Linq;
using Xunit;
using static Suite.Tests.AclmTests;

namespace Suite.Tests
{
    /// <summary>ACLM update engine: UpdateApp, UpdateObj and UpdateAndDetect against the server stand-in.</summary>
    public class AclmUpdateTests
    {
        /// <summary>
        /// Collector folder, relative to the sandbox root: UpdateObj is checked to put hpasset.exe
        /// and hpdobject.exe here rather than under Home.
        /// </summary>
        const string Asset = "Program Files (x86)/MellaDor/CPSS/HPAsset/";

        /// <summary>
        /// Adds the served tree to a freshly installed sandbox. The caller owns the returned
        /// sandbox and disposes of it with using.
        /// </summary>
        static Sandbox Served()
        {
            var sb = Installed();
            // The app manifest lists two files, one of them in a subfolder, so the test also
            // covers a file placed below Home.
            sb.Write("srv/ACLM/App/AppUpdate.xml", "<AppUpdate><File>hotfix.txt</File><File>Inventory/Extra.ini</File></AppUpdate>");
            sb.Write("srv/ACLM/App/hotfix.txt", "hotfix 2");
            sb.Write("srv/ACLM/App/Inventory/Extra.ini", "[Inventory]");
            string aclm = Path.Combine(Sandbox.Root, "IXVEVO.ActiveCheckLocalMode.SessionManager/ACLMHome/");
            // Object content is copied from the installed ACLMHome and then marked, so a served
            // copy differs from the local one only by its marker.
            sb.Write("srv/ACLM/Obj/Master.config", File.ReadAllText(aclm + "Master.config"));
            foreach (string file in new[] { "Inventory/Hardware.ini", "Inventory/Software.ini", "Inventory/SysID.ini", "IssueLists/Standard.xml", "IssueLists/SysID.xml" })
                sb.Write("srv/ACLM/Obj/" + file, File.ReadAllText(aclm + file).Replace("</IssueList>", "<!-- served --></IssueList>") + (file.EndsWith(".ini") ? "; served\n" : ""));
            foreach (string collector in new[] { "hpasset.exe", "hpdobject.exe" })
                sb.Write("srv/ACLM/Obj/" + collector, File.ReadAllText(Path.Combine(Sandbox.Root, "stubs/bin", collector)) + "# served\n");
            // The value sb.Serve returns for srv goes into CPSS ServerName, which is how the
            // engine under test finds the served files.
            sb.Import("[HKLM\\Software\\MellaDor\\CPSS]\n\"ServerName\"=\"" + sb.Serve("srv") + "\"\n");
            return sb;
        }

        [Fact]
        public void UpdateAppPutsTheServedPackagesInPlace()
        {
            using (var sb = Served())
            {
                var run = sb.Run(Probe, "UpdateAppAsync");

                // Exactly one completion line with an empty error shows that the async call
                // finished once, neither cancelled nor failed.
                Assert.Equal(new[] { "completed UpdateAppAsync cancelled=False error=" }, Lines(run.Output, "completed "));
                Assert.Equal("progress 100 [Updating application] - All files updated", Lines(run.Output, "progress ").Last());
                Assert.Equal("hotfix 2", File.ReadAllText(sb[Home + "hotfix.txt"]));
                Assert.Equal("[Inventory]", File.ReadAllText(sb[Home + "Inventory/Extra.ini"]));
                // The .new name must not remain after the update, so any staged copy has been
                // moved into place or removed.
                Assert.False(File.Exists(sb[Home + "hotfix.txt.new"]));
            }
        }

        [Fact]
        public void UpdateObjPutsTheDetectionContentAndCollectorsInPlace()
        {
            using (var sb = Served())
            {
                var run = sb.Run(Probe, "UpdateObj");

                Assert.Equal(new[] { "completed UpdateObj cancelled=False error=" }, Lines(run.Output, "completed "));
                Assert.EndsWith("; served\n", File.ReadAllText(sb[Home + "Inventory/SysID.ini"]));
                Assert.Contains("<!-- served -->", File.ReadAllText(sb[Home + "IssueLists/Standard.xml"]));
                // Collectors land in the Asset folder, not under Home.
                Assert.EndsWith("# served\n", File.ReadAllText(sb[Asset + "hpasset.exe"]));
                Assert.EndsWith("# served\n", File.ReadAllText(sb[Asset + "hpdobject.exe"]));
            }
        }

        [Fact]
        public void UpdateAndDetectRunsTheThreeStagesInTheirShareOfTheProgress()
        {
            using (var sb = Served())
            {
                var run = sb.Run(Probe, "UpdateAndDetectAsync");

                string[] progress = Lines(run.Output, "progress ");
                // Percent reads the second space-separated field: "progress 25 [Updating object
                // components] ..." gives 25.
                int Percent(string line) => int.Parse(line.Split(' ')[1]);
                string[] app = progress.Where(l => l.Contains("[Updating application]")).ToArray();
                string[] obj = progress.Where(l => l.Contains("[Updating object components]")).ToArray();
                // Lines carrying neither stage label count as the detection stage's lines.
                string[] detect = progress.Except(app).Except(obj).ToArray();
                // Application progress covers 0 to 25, object components 25 to 50, and detection
                // 50 to 100, so each stage starts exactly where the previous one ended.
                Assert.Equal(new[] { 0, 25 }, new[] { Percent(app.First()), Percent(app.Last()) });
                Assert.Equal(new[] { 25, 50 }, new[] { Percent(obj.First()), Percent(obj.Last()) });
                Assert.Equal(new[] { 50, 100 }, new[] { Percent(detect.First()), Percent(detect.Last()) });
                // Comparing the percents with a sorted copy of themselves proves that progress
                // never goes backwards across the stages.
                Assert.Equal(progress.Select(Percent).OrderBy(p => p), progress.Select(Percent));
                Assert.Equal(3, Lines(run.Output, "completed UpdateAndDetectAsync cancelled=False error=").Length);
                Assert.Equal("hotfix 2", File.ReadAllText(sb[Home + "hotfix.txt"]));
                Assert.Contains("<!-- served -->", File.ReadAllText(sb[Home + "IssueLists/SysID.xml"]));
                Assert.Contains("ConsumerSystem", File.ReadAllText(sb[Home + "IssueResults.xml"])); // the detection ran
            }
        }

        [Fact]
        public void ACancelStopsBeforeTheNextStage()
        {
            using (var sb = Served())
            {
                // The extra argument "Downloaded hotfix.txt" is the point where this run cancels,
                // during the first stage's downloads.
                var run = sb.Run(Probe, "UpdateAndDetectAsync", "Downloaded hotfix.txt");

                Assert.Equal(new[] { "completed UpdateAndDetectAsync cancelled=True error=" }, Lines(run.Output, "completed "));
                Assert.DoesNotContain("[Updating object components]", run.Output);
                Assert.DoesNotContain("Start detecting", run.Output);
                // Neither the target nor its staged .new copy remains, so a cancelled stage leaves
                // no partial update under Home.
                Assert.False(File.Exists(sb[Home + "hotfix.txt"]));
                Assert.False(File.Exists(sb[Home + "hotfix.txt.new"]));
                // The Cancel registry value reads false afterwards, so the next run does not begin
                // already cancelled.
                Assert.Equal("false", sb.Reg(ActiveCheck, "Cancel"));
            }
        }
    }
}
