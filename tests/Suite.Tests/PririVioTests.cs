/*
 * Tests the PririVio configuration library through PririVioProbe, which prints one "key: value"
 * line per answer, and tests the PelroNo tune-up runner as an executable. Each test lays out a
 * sandbox and changes one input: the translation file, the unsigned list, a rebuilt configuration
 * DLL or a registry value. It then reads the probe's answers, or the calls and host.log the runner
 * leaves behind. ConfigDll is also used by the BRIVAZA tests to build altered configurations.
 */
using System.CodeDom.Compiler;
using System.Diagnostics;
using System.IO;
using System.Linq;
using Xunit;

namespace Suite.Tests
{
    /// <summary>006 PririVio (through the probe, which makes a ConfigHelper as PelroNo does) and 012 PelroNo.</summary>
    public class PririVioTests
    {
        const string App = "Program Files (x86)/MellaDor/HP Support Framework/";
        /// <summary>
        /// Absolute path of the probe build under the repository root.
        /// </summary>
        static readonly string Probe = Path.Combine(Sandbox.Root, "tests/PririVioProbe/bin/Debug/PririVioProbe.exe");

        static Sandbox Installed()
        {
            var sb = new Sandbox();
            Assert.Equal(0, sb.Run("--layout").Code);
            return sb;
        }

        /// <summary>
        /// Returns the text after "key: " on the one line that starts with it, without a trailing
        /// carriage return: "version: 1.0\r" gives "1.0". Single throws when the key is missing or
        /// repeated, so a missing answer fails the test.
        /// </summary>
        static string Answer(string output, string key) =>
            output.Split('\n').Single(l => l.StartsWith(key + ": ")).Substring(key.Length + 2).TrimEnd('\r');

        /// <summary>Builds a configuration DLL the way the suite ships it: GARRIRA_CONFIG.xml embedded.</summary>
        internal static void ConfigDll(Sandbox sb, string transform)
        {
            // transform is "old|new", one plain text replacement in the shipped
            // GARRIRA_CONFIG.xml, so neither half may contain '|'. Null keeps the XML unchanged.
            // "<SystemAge>30</SystemAge>|<SystemAge>99999</SystemAge>", for example, raises the
            // system age.
            string xml = File.ReadAllText(Path.Combine(Sandbox.Root, "GARRIRA_Config/GARRIRA_CONFIG.xml"));
            string xmlFile = sb.Write("GARRIRA_CONFIG.xml", transform == null ? xml : xml.Replace(transform.Split('|')[0], transform.Split('|')[1]));
            // The built DLL overwrites the installed Resources/GARRIRA_Config.dll.
            var options = new CompilerParameters { OutputAssembly = sb[App + "Resources/GARRIRA_Config.dll"] };
            // Embeds the XML under the resource name GARRIRA_Config.GARRIRA_CONFIG.xml. The quotes
            // keep a path with spaces inside one compiler option.
            options.CompilerOptions = "\"/resource:" + xmlFile + ",GARRIRA_Config.GARRIRA_CONFIG.xml\"";
            // An empty class is enough, since only the embedded resource is read.
            var result = new Microsoft.CSharp.CSharpCodeProvider().CompileAssemblyFromSource(options, "class Config {}");
            Assert.False(result.Errors.HasErrors);
        }

        [Fact]
        public void TheConfigurationLoadsWithItsSectionsFiltered()
        {
            using (var sb = Installed())
            {
                var run = sb.Run(Probe);
                // Each section keeps its own order, so troubleshoot and tuneup hold the same two
                // tools in opposite orders.
                Assert.Equal("Temp,FF", Answer(run.Output, "troubleshoot"));
                Assert.Equal("FF,Temp", Answer(run.Output, "tuneup"));
                Assert.Equal("Temp", Answer(run.Output, "learn"));
                // Loading leaves a numbered copy, GARRIRA_Config1.dll, in the user's local
                // Resources folder.
                Assert.True(File.Exists(sb["Users/user/AppData/Local/MellaDor/IXVEVO Support Framework/Resources/GARRIRA_Config1.dll"]));
            }
        }

        [Fact]
        public void ResourcesFailingAFilterAreLeftOut()
        {
            using (var sb = Installed()) // untranslated title
            {
                string translation = sb[App + "Resources/Translations/en-US/localize_en-US.xml"];
                // Renaming FFTitle in the translation leaves FF's title untranslated, which drops
                // FF from both lists.
                File.WriteAllText(translation, File.ReadAllText(translation).Replace("FFTitle", "OtherTitle"));
                var run = sb.Run(Probe);
                Assert.Equal("Temp", Answer(run.Output, "troubleshoot"));
                Assert.Equal("Temp", Answer(run.Output, "tuneup"));
            }
            using (var sb = Installed()) // unsigned tool
            {
                // With DallaNex.exe unsigned, Temp drops out of troubleshoot and learn becomes
                // empty, so Temp is the entry whose tool is DallaNex.exe.
                sb.Write("unsigned", "DallaNex.exe\n");
                var run = sb.Run(Probe);
                Assert.Equal("FF", Answer(run.Output, "troubleshoot"));
                Assert.Equal("", Answer(run.Output, "learn"));
            }
            using (var sb = Installed()) // a child file that is not on disk, beside one that is
            {
                sb.Write("pkg/present.cab", "");
                // A single Child whose file is absent drops FF.
                ConfigDll(sb, "<Command>\"HPDeleteFFTemp.exe\"</Command>|<Command>\"HPDeleteFFTemp.exe\"</Command><Child>" + sb["pkg/missing.cab"] + "</Child>");
                Assert.Equal("Temp", Answer(sb.Run(Probe).Output, "troubleshoot"));
                // With one absent and one present child, FF comes back, so one child on disk is
                // enough.
                ConfigDll(sb, "<Command>\"HPDeleteFFTemp.exe\"</Command>|<Command>\"HPDeleteFFTemp.exe\"</Command><Child>" + sb["pkg/missing.cab"] + "</Child><Child>" + sb["pkg/present.cab"] + "</Child>");
                Assert.Equal("Temp,FF", Answer(sb.Run(Probe).Output, "troubleshoot"));
            }
            using (var sb = Installed()) // an unsigned configuration does not load
            {
                sb.Write("unsigned", "GARRIRA_Config.dll\n");
                var run = sb.Run(Probe);
                // An unsigned configuration ends the probe with a non-zero code before it gives
                // any answer.
                Assert.NotEqual(0, run.Code);
                Assert.DoesNotContain("troubleshoot:", run.Output);
            }
        }

        [Fact]
        public void ReloadTakesTheNewConfigurationAndIsReset()
        {
            using (var sb = Installed())
            {
                Assert.Equal("1.0", Answer(sb.Run(Probe).Output, "version"));
                ConfigDll(sb, "<ConfigVersion>1.0</ConfigVersion>|<ConfigVersion>2.0</ConfigVersion>");
                // Reload set to 1 under HKCU makes the next load take the rebuilt DLL and reset
                // the flag to 0.
                sb.Import("[HKCU\\Software\\MellaDor\\HPActiveSupport\\GARRIRA]\n\"Reload\"=\"1\"\n");

                Assert.Equal("2.0", Answer(sb.Run(Probe).Output, "version"));
                Assert.Equal("0", sb.Reg(@"HKCU\Software\MellaDor\HPActiveSupport\GARRIRA", "Reload"));
            }
            using (var sb = Installed()) // in one process: the loaded copy keeps its number, the new one takes the next
            {
                ConfigDll(sb, "<ConfigVersion>1.0</ConfigVersion>|<ConfigVersion>2.0</ConfigVersion>");
                // Moves the rebuilt 2.0 DLL aside and restores the shipped DLL, so the probe loads
                // 1.0 first and then reloads from new.dll.
                File.Move(sb[App + "Resources/GARRIRA_Config.dll"], sb["new.dll"]);
                File.Copy(Path.Combine(Sandbox.Bin, "GARRIRA_Config.dll"), sb[App + "Resources/GARRIRA_Config.dll"]);

                // The reload command gets the new DLL and the installed path it replaces.
                var run = sb.Run(Probe, "reload", sb["new.dll"], sb[App + "Resources/GARRIRA_Config.dll"]);

                Assert.Equal("1.0", Answer(run.Output, "version"));
                Assert.Equal("2.0", Answer(run.Output, "reloaded"));
            }
        }

        [Fact]
        public void ContactLookupsFollowTheCountry()
        {
            using (var sb = Installed())
            {
                var run = sb.Run(Probe); // no Country: the OS locale 0409 gives US
                Assert.Equal("US", Answer(run.Output, "country"));
                Assert.Equal("Chat,Phone,Email", Answer(run.Output, "services"));
                Assert.Equal("CarePack,ExtendedWarranty", Answer(run.Output, "warranties"));
                Assert.Equal("Disc_Chat_US", Answer(run.Output, "disclaimer"));
                Assert.Equal("Support anrufen", Answer(run.Output, "localized"));

                // A Country value in the registry overrides the locale: DE narrows the services
                // and switches the disclaimer.
                sb.Import("[HKLM\\Software\\MellaDor\\HPActiveSupport\\GARRIRA]\n\"Country\"=\"DE\"\n");
                run = sb.Run(Probe);
                Assert.Equal("Chat,Phone", Answer(run.Output, "services"));
                Assert.Equal("Disc_Chat_EU", Answer(run.Output, "disclaimer"));

                sb.Import("[HKLM\\Software\\MellaDor\\HPActiveSupport\\GARRIRA]\n\"Country\"=\"BR\"\n");
                Assert.Equal("Phone", Answer(sb.Run(Probe).Output, "services"));
            }
        }

        [Fact]
        public void PelroNoRunsExactlyTheOptedInToolsInConfigurationOrder()
        {
            using (var sb = Installed())
            {
                sb.Write("Temp/t.txt", "t");
                // Optin entries match regardless of case and surrounding spaces. Run order follows
                // the configuration, not the order of the Optin list.
                sb.Import("[HKLM\\Software\\MellaDor\\HPActiveSupport\\GARRIRA\\Tune-up]\n\"Optin\"=\"Temp , ff\"\n");
                Assert.Equal(0, sb.Run("PelroNo.exe").Code);
                var registered = File.ReadAllLines(sb["host.log"]).Where(l => l.StartsWith("RegisterGARRIRAClient")).ToArray();
                Assert.Equal(new[] { "RegisterGARRIRAClient HPDeleteFFTemp", "RegisterGARRIRAClient DallaNex" }, registered);
                // The Temp tool ran and removed the file from the sandbox's Temp.
                Assert.False(File.Exists(sb["Temp/t.txt"]));

                File.Delete(sb["host.log"]);
                sb.Import("[HKLM\\Software\\MellaDor\\HPActiveSupport\\GARRIRA\\Tune-up]\n\"Optin\"=\"temp\"\n");
                Assert.Equal(0, sb.Run("PelroNo.exe").Code);
                // With only temp opted in, DallaNex is the one registered client.
                Assert.Equal("RegisterGARRIRAClient DallaNex", File.ReadAllLines(sb["host.log"])[0]);
                Assert.Single(File.ReadAllLines(sb["host.log"]).Where(l => l.StartsWith("RegisterGARRIRAClient")));

                File.Delete(sb["host.log"]);
                sb.Import("[HKLM\\Software\\MellaDor\\HPActiveSupport\\GARRIRA\\Tune-up]\n\"Optin\"=\"\"\n");
                Assert.Equal(0, sb.Run("PelroNo.exe").Code);
                // An empty Optin runs nothing, so no host.log is written.
                Assert.False(File.Exists(sb["host.log"]));
            }
        }

        [Fact]
        public void CancelEndsTheRunner()
        {
            using (var sb = Installed())
            {
                // A copied sleep binary named BelmeNix.exe runs for up to 60 seconds as the runner
                // to cancel.
                File.Copy("/bin/sleep", sb["BelmeNix.exe"]);
                Sandbox.MakeExecutable(sb["BelmeNix.exe"]);
                var runner = Process.Start(sb["BelmeNix.exe"], "60");

                Assert.Equal(0, sb.Run("PelroNo.exe", "/CANCEL").Code);

                // /CANCEL kills the runner by image name through taskkill. The process ends within
                // five seconds, and no tool is started.
                Assert.Contains("taskkill.exe /f /im BelmeNix.exe", sb.Calls);
                Assert.True(runner.WaitForExit(5000));
                Assert.False(File.Exists(sb["host.log"]));
            }
        }
    }
}
