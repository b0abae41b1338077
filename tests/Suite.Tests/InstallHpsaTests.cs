/*
 * Drives the InstallHPSA setup in a sandbox prepared with --setup, running it silently through the
 * --forms host. Each test checks the exit code, the last line printed, the log written to Temp and
 * the order of external programs in sb.Calls. Installed first writes an older product version with
 * its schedule settings. That lets the tests cover a fresh install, upgrades from below five, from
 * four and from six or later, a downgrade, and the refusal while the support application runs.
 * Exit codes are compared after masking with 0xff, since the process exit status keeps only the
 * low byte.
 */
using System.Diagnostics;
using System.IO;
using System.Linq;
using Xunit;

namespace Suite.Tests
{
    /// <summary>002 InstallHPSA: the setup with the installer package stand-ins.</summary>
    public class InstallHpsaTests
    {
        /// <summary>
        /// Install folder of the product, relative to the sandbox.
        /// </summary>
        const string App = "Program Files/MellaDor/IXVEVO Support Framework/";
        const string Product = @"HKLM\Software\MellaDor\HPActiveSupport";

        static Sandbox Setup()
        {
            var sb = new Sandbox();
            Assert.Equal(0, sb.Run("--setup").Code);
            return sb;
        }

        /// <summary>An installed older version with its settings.</summary>
        static void Installed(Sandbox sb, string version)
        {
            Directory.CreateDirectory(sb["hphc/tools"]);
            // Version and Path describe the older install. The HPHC and Tune-up schedules are the
            // settings the upgrade tests look for afterwards, and hphc/tools exists so the old
            // health-check path is a real folder.
            sb.Import($@"[HKLM\Software\MellaDor\HPActiveSupport]
""Version""=""{version}""
""Path""=""{sb.Dir}/{App}""
[HKLM\Software\MellaDor\HPActiveSupport\HPHC]
""Path""=""{sb.Dir}/hphc/""
""Frequency""=""Weekly""
""RunTime""=""10:00""
""Install""=""Yes""
""Send""=""Yes""
[HKLM\Software\MellaDor\HPActiveSupport\GARRIRA\Tune-up]
""RunDay""=""Monday""
""Frequency""=""Weekly""
""RunTime""=""12:00""
");
        }

        /// <summary>
        /// Runs the setup executable under the --forms host with the given switches, returning the
        /// exit code and the output.
        /// </summary>
        static (int Code, string Output) Install(Sandbox sb, params string[] args) =>
            sb.Run("--forms", new[] { sb["setup/InstallHPSA.exe"] }.Concat(args).ToArray());

        /// <summary>
        /// Single fails unless exactly one HPSA_Install_*.txt log exists in Temp.
        /// </summary>
        static string Log(Sandbox sb) => File.ReadAllText(Directory.GetFiles(sb["Temp"], "HPSA_Install_*.txt").Single());

        /// <summary>
        /// Reduces sb.Calls to the program name of each recorded call, dropping carriage returns
        /// and blank lines, so the order of calls can be compared.
        /// </summary>
        static string[] Calls(Sandbox sb) => sb.Calls.Replace("\r", "").Split('\n').Where(l => l != "").Select(l => l.Split(' ')[0]).ToArray();

        [Fact]
        public void AFreshInstallRunsThePackageAndConfiguresWhatItLaidDown()
        {
            using (var sb = Setup())
            {
                var run = Install(sb, "/s");

                Assert.Equal(0, run.Code);
                Assert.Equal("0", run.Output.Trim().Split('\n').Last()); // Mono may say first that it could not set the X locale modifiers
                // The whole sequence is compared, so adding, dropping or reordering any external
                // call fails this test.
                Assert.Equal(new[] { "net.exe", "net.exe", "msiinstaller.exe", "taskkill.exe", "GARRIRA_utils.exe", "vcredist_x86", "regsvr32.exe", "msiexec.exe", "install.cmd", "regsvr32.exe", "HPHASUtil.exe" }, Calls(sb));
                Assert.Contains("msiinstaller.exe /s\n", sb.Calls); // the switches go on to the package
                Assert.Contains("GARRIRA_utils.exe /SetFirstBootTask True False", sb.Calls);
                Assert.EndsWith("Installation has completed.", Log(sb).TrimEnd());
                Assert.Equal("TestLine", sb.Reg(Product, "ProductLine"));
                Assert.Equal("en-US", sb.Reg(Product + @"\HPHC", "Lang"));
                Assert.Equal("aclm-server.example", sb.Reg(@"HKLM\Software\MellaDor\CPSS", "ServerName"));
                Assert.Equal("00000000-0000-0000-0000-000000000001", sb.Reg(@"HKLM\Software\MellaDor\System Properties", "UUID"));
                Assert.True(File.Exists(sb["Program Files/MellaDor/IXVEVO Health Check/tools/asl.txt"]));
                Assert.True(File.Exists(sb[App + "Resources/Accessories/Accessories.dll"])); // Resource.exe ran
                Assert.False(File.Exists(sb["Temp/upgrade.txt"]));
                Assert.False(File.Exists(sb["Windows/Help/OEM/init.txt"])); // the rights check cleans up after itself
            }
        }

        [Fact]
        public void AnUpgradeFromBelowSixKeepsTheSettingsAndInstallsTheTray()
        {
            using (var sb = Setup())
            {
                Installed(sb, "5.1.0.0");
                // the stand-alone resources' removal commands: one without quotes is passed over, the others still run
                sb.Write(App + "Resources/Install/a.txt", "remove.exe /all");
                sb.Write(App + "Resources/Install/b.txt", $"\"{sb["setup/HPHASUtil.exe"]}\" /remove b");
                sb.Write(App + "Resources/Install/c.txt", $"\"{sb["setup/HPHASUtil.exe"]}\" /remove c");

                var run = Install(sb, "/s");

                Assert.Equal(0, run.Code);
                // The upgrade calls the old uninstaller before any other program.
                Assert.Equal("UninstallHPSA.exe", Calls(sb)[0]);
                Assert.Contains("HPHASUtil.exe /remove b", sb.Calls);
                Assert.Contains("HPHASUtil.exe /remove c", sb.Calls);
                // The unquoted line must not raise the array-index error, whose message contains
                // "outside the bounds".
                Assert.DoesNotContain("outside the bounds", Log(sb));
                // Below six the tray DLL is registered. The path joins the sandbox's forward-slash
                // part with the backslash part that the setup appends.
                Assert.Contains("regsvr32.exe /s " + sb.Dir + "/" + App + "Resources\\GARRIRAMessenger\\GARRIRATaskbar.dll", sb.Calls);
                Assert.Contains("Upgrading version: 5.1.0.0", Log(sb));
                // The schedule values written by Installed survive the uninstall and reinstall.
                Assert.Equal("Weekly", sb.Reg(Product + @"\HPHC", "Frequency"));
                Assert.Equal("Yes", sb.Reg(Product + @"\HPHC", "Send"));
                Assert.Equal("Monday", sb.Reg(Product + @"\GARRIRA\Tune-up", "RunDay"));
                Assert.Equal("12:00", sb.Reg(Product + @"\GARRIRA\Tune-up", "RunTime"));
            }
        }

        [Fact]
        public void AnUpgradeFromFourRestoresOnlyInstallAndSendAndUsesThePackagesHealthCheckFolder()
        {
            using (var sb = Setup())
            {
                Installed(sb, "4.5.0.0");
                // the old uninstaller clears the schedule
                File.Delete(sb["setup/UninstallHPSA.exe"]);
                // The replacement uninstaller is a shell script that deletes Frequency and
                // RunTime, so the test can see which values the setup puts back on its own.
                sb.Write("setup/UninstallHPSA.exe", $"#!/bin/sh\nmono '{Sandbox.Bin}/reg.exe' delete '{Product}\\HPHC' /v Frequency /f\nmono '{Sandbox.Bin}/reg.exe' delete '{Product}\\HPHC' /v RunTime /f\n");
                // The script needs the execute bit to run as a program.
                Sandbox.MakeExecutable(sb["setup/UninstallHPSA.exe"]);

                Assert.Equal(0, Install(sb, "/s").Code);

                // Frequency and RunTime stay deleted while Send comes back.
                Assert.Null(sb.Reg(Product + @"\HPHC", "Frequency"));
                Assert.Null(sb.Reg(Product + @"\HPHC", "RunTime"));
                Assert.Equal("Yes", sb.Reg(Product + @"\HPHC", "Send"));
                // Path now names the package's health-check folder, not the old hphc folder.
                Assert.Equal(sb.Dir + "/Program Files/MellaDor/IXVEVO Health Check/", sb.Reg(Product + @"\HPHC", "Path"));
                Assert.True(File.Exists(sb["Program Files/MellaDor/IXVEVO Health Check/tools/asl.txt"]));
            }
        }

        [Fact]
        public void AnUpgradeFromSixOrLaterAsksForARestart()
        {
            using (var sb = Setup())
            {
                Installed(sb, "6.2.0.0");
                var run = Install(sb, "/s");
                // 3010 & 0xff is 194, which is what the exit status carries; the printed line
                // keeps the full 3010.
                Assert.Equal(3010 & 0xff, run.Code);
                Assert.Equal("3010", run.Output.Trim().Split('\n').Last());
                // From version six on, the tray DLL is not registered again.
                Assert.DoesNotContain("GARRIRATaskbar.dll", sb.Calls);
            }
            using (var sb = Setup()) // the same tray version ships: the installed tray is kept
            {
                Installed(sb, "6.2.0.0");
                File.Copy(sb["setup/InstallHPSA.exe"], sb.Write(App + "Resources/GARRIRAMessenger/GARRIRATaskbar.dll", ""), true);
                sb.Write("setup/TaskBar.txt", "7.0.0.0");
                var run = Install(sb, "/s");
                Assert.Equal(0, run.Code);
                Assert.Contains("System Tray Not Upgraded. Version Installing: 7.0.0.0", Log(sb));
                // With the tray kept, the runtime redistributable is not run.
                Assert.DoesNotContain("vcredist_x86", sb.Calls);
            }
        }

        [Fact]
        public void ADowngradeIsRefused()
        {
            using (var sb = Setup())
            {
                Installed(sb, "8.0.0.0");
                var run = Install(sb, "/s");
                // 1602 & 0xff is 66. A downgrade ends before any external program is called.
                Assert.Equal(1602 & 0xff, run.Code);
                Assert.Equal("", sb.Calls);
            }
        }

        [Fact]
        public void TheSetupRefusesWhileTheSupportApplicationRuns()
        {
            using (var sb = Setup())
            {
                // a process named GARRIRA; in a short folder, as Mono names a process after its whole path when it is long
                string folder = Directory.CreateDirectory("/tmp/ga." + System.Guid.NewGuid().ToString("N").Substring(0, 8)).FullName;
                // The copied sleep binary, named GARRIRA and told to sleep 120 seconds, is the
                // running application the setup finds.
                File.Copy("/bin/sleep", folder + "/GARRIRA");
                Sandbox.MakeExecutable(folder + "/GARRIRA");
                var app = Process.Start(folder + "/GARRIRA", "120");
                try
                {
                    // the refusal is a message box: press its OK
                    var psi = new ProcessStartInfo("xvfb-run", "-a bash -c '" + Path.Combine(Sandbox.Root, "stubs/start") + " \"$0\" & timeout 60 xdotool search --sync --onlyvisible --name \"^OK$\" >/dev/null; sleep 1; xdotool key Return; wait $!; exit $?' '" + sb["setup/InstallHPSA.exe"] + "'") { UseShellExecute = false };
                    psi.EnvironmentVariables["SANDBOX"] = sb.Dir;
                    var setup = Process.Start(psi);
                    // Allows up to two minutes for the whole refusal round trip.
                    Assert.True(setup.WaitForExit(120000));
                    Assert.Equal(1602 & 0xff, setup.ExitCode);
                }
                finally
                {
                    // Killing the process in finally stops it from outliving a failed assertion.
                    app.Kill();
                    app.WaitForExit(); // gone before the next setup looks for it
                    Directory.Delete(folder, true);
                }
                // The log holds only the refusal and its return code, and no program was called.
                Assert.Equal("Error: IXVEVO Support Assistant is currently open. Please close the application before attempting to install it.\nReturn Code: 1602", Log(sb).Replace("\r", "").Trim());
                Assert.Equal("", sb.Calls);
            }
        }
    }
}
