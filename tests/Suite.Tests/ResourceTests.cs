/*
 * Runs Resource.exe in fresh sandboxes and checks which flag files and which Start Menu shortcut
 * it places or removes. Machine builds each sandbox with the thermal tool's executable, a
 * machine.ini giving the product name and the casl thermal value, and registry values for the
 * support folder, logging and the second cooling tool's path. Each test then runs the program and
 * reads the sandbox's files. Exit codes are compared as a process exit status holds them, in their
 * low eight bits only.
 */
using System.IO;
using Xunit;

namespace Suite.Tests
{
    /// <summary>014 Resource: install and uninstall of the thermal and accessories flags.</summary>
    public class ResourceTests
    {
        /// <summary>
        /// The tests read the presence of this file as the thermal flag being placed. The
        /// executable beside it is seeded by Machine and must still be there after uninstall.
        /// </summary>
        const string Flag = "hpsa/Resources/HPThermalAssistant/HPThermalAssistant.dll";
        const string Shortcut = "ProgramData/Microsoft/Windows/Start Menu/Programs/HP/HP CoolSense.lnk"; // the machine's Common Programs

        /// <summary>
        /// The defaults describe a model the tests treat as matching, with a supported thermal
        /// value and an empty path for the second cooling tool. Each test overrides one of them to
        /// reach another branch.
        /// </summary>
        static Sandbox Machine(string coolSensePath = "", string casl = "e_OK", string product = "HP Pavilion dv6 (XYZ)")
        {
            var sb = new Sandbox();
            Directory.CreateDirectory(sb["hpsa/Resources/HPThermalAssistant"]);
            sb.Write("hpsa/Resources/HPThermalAssistant/HPThermalAssistant.exe", "");
            // The ini text puts the product name and the casl value in their sections. Changing
            // product or casl is how the tests switch the thermal branch off.
            sb.Write("machine.ini", $"[Win32_ComputerSystemProduct]\nName={product}\n[hpCasl]\nDiags.ThermalControl={casl}\n");
            // The support path ends in a slash, so a shortcut target built from it starts with
            // sb.Dir + "/hpsa/".
            sb.Import($@"[HKLM\Software\MellaDor\HPActiveSupport]
""Path""=""{sb.Dir}/hpsa/""
[HKLM\Software\Microsoft\Assistance\Client\1.0\Namespaces\OEM]
""logging""=""true""
[HKLM\Software\MellaDor\HP CoolSense]
""CoolSensePath""=""{coolSensePath}""
");
            return sb;
        }

        [Fact]
        public void InstallPlacesTheFlagOnlyForTheSecondCoolingTool()
        {
            // A non-empty path for the second cooling tool leads to the flag alone, with no
            // shortcut, and a detection line in the error log.
            using (var sb = Machine(coolSensePath: @"C:\Program Files\HP\HP CoolSense\CoolSense.exe"))
            {
                Assert.Equal(0, sb.Run("Resource.exe").Code);

                Assert.True(File.Exists(sb[Flag]));
                Assert.False(File.Exists(sb[Shortcut]));
                Assert.Contains("CoolSense2 detected", File.ReadAllText(sb["ProgramData/MellaDor/HP Support Framework/Logs/Error/ResourceEXELog.txt"]));
            }
        }

        [Fact]
        public void InstallPlacesShortcutAndFlagForTheFirstCoolingToolOnAMatchingModelOnly()
        {
            // With every default, both the flag and a shortcut appear. The shortcut is read as
            // text and must target the thermal executable with /p 1.
            using (var sb = Machine())
            {
                Assert.Equal(0, sb.Run("Resource.exe").Code);

                Assert.True(File.Exists(sb[Flag]));
                string lnk = File.ReadAllText(sb[Shortcut]);
                // The separators are mixed: the registry path gives the forward-slash prefix, and
                // the resource path is added with backslashes.
                Assert.Contains("TargetPath=" + sb.Dir + "/hpsa/Resources\\HPThermalAssistant\\HPThermalAssistant.exe", lnk);
                Assert.Contains("Arguments=/p 1", lnk);
            }
            // Another product name alone keeps the flag out.
            using (var sb = Machine(product: "HP ProBook 450"))
            {
                Assert.Equal(0, sb.Run("Resource.exe").Code);
                Assert.False(File.Exists(sb[Flag]));
            }
            // An unsupported casl value keeps out both the flag and the shortcut, even on the
            // matching model.
            using (var sb = Machine(casl: "UNSUPPORTED_OPERATION"))
            {
                Assert.Equal(0, sb.Run("Resource.exe").Code);
                Assert.False(File.Exists(sb[Flag]));
                Assert.False(File.Exists(sb[Shortcut]));
            }
        }

        [Fact]
        public void InstallPlacesTheAccessoriesFlagWhenThePageIsThere()
        {
            // With casl unsupported, only the accessories branch can place anything. The first run
            // shows the program does not create the Accessories folder itself; the second shows
            // that an existing folder gets Accessories.dll.
            using (var sb = Machine(casl: "UNSUPPORTED_OPERATION"))
            {
                Assert.Equal(0, sb.Run("Resource.exe").Code);
                Assert.False(Directory.Exists(sb["hpsa/Resources/Accessories"]));

                Directory.CreateDirectory(sb["hpsa/Resources/Accessories"]);
                Assert.Equal(0, sb.Run("Resource.exe").Code);
                Assert.True(File.Exists(sb["hpsa/Resources/Accessories/Accessories.dll"]));
            }
        }

        [Fact]
        public void UninstallRemovesWhatInstallPlaced()
        {
            using (var sb = Machine())
            {
                // The Accessories folder is created first, so one install places both flags and
                // the shortcut and uninstall has all of them to remove.
                Directory.CreateDirectory(sb["hpsa/Resources/Accessories"]);
                Assert.Equal(0, sb.Run("Resource.exe").Code);
                Assert.True(File.Exists(sb[Shortcut]));

                // Uninstall must delete the placed flags and leave no start/HP folder, yet keep
                // the executable Machine seeded.
                Assert.Equal(0, sb.Run("Resource.exe", "/UNINSTALL").Code);

                Assert.False(File.Exists(sb[Flag]));
                Assert.False(Directory.Exists(sb["start/HP"]));
                Assert.False(File.Exists(sb["hpsa/Resources/Accessories/Accessories.dll"]));
                Assert.True(File.Exists(sb["hpsa/Resources/HPThermalAssistant/HPThermalAssistant.exe"]));
            }
        }

        [Fact]
        public void AFailedStepExitsWith1603()
        {
            using (var sb = Machine(casl: "UNSUPPORTED_OPERATION"))
            {
                sb.Import("[HKLM\\Software\\Microsoft\\Assistance\\Client\\1.0\\Namespaces\\OEM]\n\"debug\"=\"true\"\n");
                sb.Write("hpsa/Resources/Accessories", ""); // debug forces the accessories flag, but a file holds its folder's place

                // An exit status keeps only its low eight bits, so 1603 arrives as 1603 & 0xff =
                // 67.
                Assert.Equal(1603 & 0xff, sb.Run("Resource.exe").Code);
            }
        }
    }
}
