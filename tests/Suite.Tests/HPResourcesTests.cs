using System.IO;
using Xunit;

namespace Suite.Tests
{
    /// <summary>011 HPResources: the content updater against the server stand-in.</summary>
    public class HPResourcesTests
    {
        /// <summary>
        /// The TestLine and 1.0 in this path match the ProductLine and ConfigVersion values that
        /// Machine writes, so keep them in step.
        /// </summary>
        const string Srv = "srv/HPApps/OnlineDiag/ActiveCheck/TestLine/1.0/GARRIRA/";

        static Sandbox Machine(string localVersion = "1.0.0.0")
        {
            var sb = new Sandbox();
            Directory.CreateDirectory(sb["srv"]);
            Directory.CreateDirectory(sb["hpsa/Resources/Disc"]);
            Directory.CreateDirectory(sb["hpsa/Resources/images"]);
            Directory.CreateDirectory(sb["hpsa/Warranty"]);
            Directory.CreateDirectory(sb["hphc/Tools"]);
            // The unpacker goes under the health-check Tools folder and GARRIRA_utils.exe beside
            // the app, both copied from the stubs.
            File.Copy(Path.Combine(Sandbox.Root, "stubs/bin/unzip.exe"), sb["hphc/Tools/unzip.exe"]);
            File.Copy(Path.Combine(Sandbox.Root, "stubs/bin/GARRIRA_utils.exe"), sb["hpsa/GARRIRA_utils.exe"]);
            // 014's Resource.exe with what it needs, as the resources archive delivers it
            foreach (string file in new[] { "Resource.exe", "Accessories.dll", "HPThermalAssistant.dll", "HPCASLresults.dll", "IWshRuntimeLibrary.dll", "System.Management.dll" })
                File.Copy(Path.Combine(Sandbox.Bin, file), sb["hpsa/Resources/" + file]);
            // srv was created above, so it can be served before any test writes files into it.
            string server = sb.Serve("srv");
            // Paths are built from sb.Dir with forward slashes and a trailing slash. Reload starts
            // at 0 so that test D can see the updater set it.
            sb.Import($@"[HKLM\Software\MellaDor\HPActiveSupport]
""Path""=""{sb.Dir}/hpsa/""
""ProductLine""=""TestLine""
[HKLM\Software\MellaDor\HPActiveSupport\GARRIRA]
""ConfigVersion""=""1.0""
""ResourceVersion""=""{localVersion}""
""HASVersion""=""{localVersion}""
""WarrantyVersion""=""{localVersion}""
[HKLM\Software\MellaDor\HPActiveSupport\HPHC]
""Path""=""{sb.Dir}/hphc/""
[HKLM\Software\MellaDor\CPSS]
""ServerName""=""{server}""
[HKCU\Software\MellaDor\HPActiveSupport\GARRIRA]
""Reload""=""0""
");
            return sb;
        }

        static void ServeResources(Sandbox sb)
        {
            Directory.CreateDirectory(sb["hpsa/Resources/Accessories"]); // the accessories page, among the resources
            sb.Write(Srv + "GARRIRA_Resources.xml", "<GARRIRA_Resources><ResourceVersion>2.0.0.0</ResourceVersion><Resource><Name>ResA</Name><Version>1.0.0.1</Version></Resource></GARRIRA_Resources>");
            sb.Zip(Srv + "ResA.cab", "resA.txt", "resource A");
            sb.Zip(Srv + "Translations/en-US/localize_en-US.cab", "localize_en-US.xml", "<localize/>");
            sb.Zip(Srv + "GARRIRA_Config.cab", "GARRIRA_Config.dll", "config");
        }

        [Fact]
        public void A_HelpTopicsAreUnpackedAndRegistered()
        {
            using (var sb = Machine())
            {
                // The help manifest lists one topic with an image, and one escalation page with
                // its redirect URL and style sheet.
                sb.Write(Srv + "HAS/GARRIRA_H1S.xml", "<GARRIRA_H1S><HASVersion>2.0.0.0</HASVersion><Resource><Name>TopicA</Name><Version>1.0.0.1</Version><GARRIRAImage>imgA</GARRIRAImage></Resource>"
                    + "<Escalation><Name>Esc</Name><Version>1.0.0.1</Version><RedirectURL>http://esc</RedirectURL><CSS>esc.css</CSS></Escalation></GARRIRA_H1S>");
                sb.Zip(Srv + "HAS/en-US/TopicA_en-US.cab", "topicA.htm", "topic");
                sb.Zip(Srv + "HAS/en-US/Esc_en-US.cab", "esc.htm", "escalation");
                sb.Zip(Srv + "images/imgA.cab", "imgA.png", "image");
                sb.Zip(Srv + "Translations/en-US/localize_en-US.cab", "localize_en-US.xml", "<localize/>");

                // The run's output is the failure message, so a non-zero exit shows what the
                // updater printed.
                var run = sb.Run("HPResources.exe"); Assert.True(run.Code == 0, run.Output);

                Assert.Equal("topic", File.ReadAllText(sb["Windows/Help/OEM/en-US/topicA.htm"]));
                Assert.True(File.Exists(sb["Windows/Help/OEM/en-US/esc.htm"]));
                // The topic cab is unpacked into the help folder and does not stay there.
                Assert.False(File.Exists(sb["Windows/Help/OEM/en-US/TopicA_en-US.cab"]));
                Assert.True(File.Exists(sb["hpsa/Resources/images/imgA.png"]));
                // Each topic gets an empty Titles value named after the topic and its locale.
                Assert.Equal("", sb.Reg(@"HKLM\SOFTWARE\Microsoft\Assistance\Client\1.0\Namespaces\OEM\en-US\Titles", "TopicA_en-US"));
                // Escalation properties are keyed by the mshelp id under TopicProperties.
                const string escalation = @"HKLM\SOFTWARE\Microsoft\Assistance\Client\1.0\Namespaces\OEM\TopicProperties\mshelp://help/?id=escalation";
                Assert.Equal("http://esc", sb.Reg(escalation, "RedirectURL"));
                Assert.Equal("esc.css", sb.Reg(escalation, "CSS"));
                // The manifest's HASVersion is recorded locally, and the manifest is kept both in
                // Resources and in the help scripts folder.
                Assert.Equal("2.0.0.0", sb.Reg(@"HKLM\Software\MellaDor\HPActiveSupport\GARRIRA", "HASVersion"));
                Assert.True(File.Exists(sb["hpsa/Resources/GARRIRA_H1S.xml"]));
                Assert.True(File.Exists(sb["Windows/Help/OEM/scripts/GARRIRA_H1S.xml"]));
            }
        }

        [Fact]
        public void B_DisclaimersAreUnpacked()
        {
            using (var sb = Machine())
            {
                sb.Write(Srv + "GARRIRA_Disc.xml", "<GARRIRA_Disc><DiscVersion>2.0.0.0</DiscVersion><Disclaimer><Name>DiscA</Name><Version>1.0.0.1</Version></Disclaimer></GARRIRA_Disc>");
                sb.Zip(Srv + "DiscA.cab", "discA.txt", "disclaimer");

                var run = sb.Run("HPResources.exe"); Assert.True(run.Code == 0, run.Output);

                Assert.Equal("disclaimer", File.ReadAllText(sb["hpsa/Resources/Disc/discA.txt"]));
                // The disclaimer manifest is kept in Disc with the new DiscVersion, and the
                // archive itself is gone.
                Assert.Contains("<DiscVersion>2.0.0.0</DiscVersion>", File.ReadAllText(sb["hpsa/Resources/Disc/GARRIRA_Disc.xml"]));
                Assert.False(File.Exists(sb["hpsa/Resources/Disc/DiscA.cab"]));
            }
        }

        [Fact]
        public void C_ResourcesAreUnpackedThenResourceExeRuns()
        {
            using (var sb = Machine())
            {
                ServeResources(sb);

                var run = sb.Run("HPResources.exe"); Assert.True(run.Code == 0, run.Output);

                // ResA's archive unpacks straight into Resources.
                Assert.Equal("resource A", File.ReadAllText(sb["hpsa/Resources/resA.txt"]));
                Assert.True(File.Exists(sb["hpsa/Resources/GARRIRA_Resources.xml"]));
                Assert.True(File.Exists(sb["hpsa/Resources/Accessories/Accessories.dll"])); // Resource.exe ran

            }
        }

        [Fact]
        public void D_TranslationsAndConfigArriveAndReloadIsSet()
        {
            using (var sb = Machine())
            {
                ServeResources(sb);

                var run = sb.Run("HPResources.exe"); Assert.True(run.Code == 0, run.Output);

                Assert.True(File.Exists(sb["hpsa/Resources/Translations/en-US/localize_en-US.xml"]));
                Assert.Equal("config", File.ReadAllText(sb["hpsa/Resources/GARRIRA_Config.dll"]));
                // ResourceVersion advances and Reload becomes 1, the flag that makes PririVio load
                // the new configuration.
                Assert.Equal("2.0.0.0", sb.Reg(@"HKLM\Software\MellaDor\HPActiveSupport\GARRIRA", "ResourceVersion"));
                Assert.Equal("1", sb.Reg(@"HKCU\Software\MellaDor\HPActiveSupport\GARRIRA", "Reload"));
            }
            using (var sb = Machine()) // a resource the server lacks: the configuration arrives, the version waits for the next run
            {
                ServeResources(sb);
                // Removing ResA.cab from the server makes one listed resource undownloadable.
                File.Delete(sb[Srv + "ResA.cab"]);

                var run = sb.Run("HPResources.exe"); Assert.True(run.Code == 0, run.Output);

                // The configuration DLL is placed despite the failed resource, while
                // ResourceVersion keeps its old value.
                Assert.Equal("config", File.ReadAllText(sb["hpsa/Resources/GARRIRA_Config.dll"]));
                Assert.Equal("1.0.0.0", sb.Reg(@"HKLM\Software\MellaDor\HPActiveSupport\GARRIRA", "ResourceVersion"));
            }
        }

        [Fact]
        public void E_WarrantyToolIsUnpacked()
        {
            using (var sb = Machine())
            {
                ServeResources(sb); // the warranty job runs after the resources job, in its Try
                sb.Write(Srv + "GARRIRA_Warranty.xml", "<GARRIRA_Warranty><WarrantyVersion>2.0.0.0</WarrantyVersion></GARRIRA_Warranty>");
                sb.Zip(Srv + "BRIVAZA.cab", "BRIVAZA.exe", "tool");

                var run = sb.Run("HPResources.exe"); Assert.True(run.Code == 0, run.Output);

                // The tool unpacks into the Warranty folder, and WarrantyVersion takes the
                // manifest's value.
                Assert.Equal("tool", File.ReadAllText(sb["hpsa/Warranty/BRIVAZA.exe"]));
                Assert.Equal("2.0.0.0", sb.Reg(@"HKLM\Software\MellaDor\HPActiveSupport\GARRIRA", "WarrantyVersion"));
            }
            using (var sb = Machine()) // an unsigned tool is not unpacked, and the version waits for the next run
            {
                ServeResources(sb);
                sb.Write(Srv + "GARRIRA_Warranty.xml", "<GARRIRA_Warranty><WarrantyVersion>2.0.0.0</WarrantyVersion></GARRIRA_Warranty>");
                sb.Zip(Srv + "BRIVAZA.cab", "BRIVAZA.exe", "tool");
                // Each line of the sandbox's unsigned file names an archive that fails the
                // signature check.
                sb.Write("unsigned", "BRIVAZA.cab\n");

                var run = sb.Run("HPResources.exe"); Assert.True(run.Code == 0, run.Output);

                Assert.False(File.Exists(sb["hpsa/Warranty/BRIVAZA.exe"]));
                Assert.Equal("1.0.0.0", sb.Reg(@"HKLM\Software\MellaDor\HPActiveSupport\GARRIRA", "WarrantyVersion"));
            }
        }

        [Fact]
        public void NothingIsDownloadedWhenTheLocalVersionIsCurrent()
        {
            using (var sb = Machine(localVersion: "2.0.0.0"))
            {
                ServeResources(sb);
                sb.Write(Srv + "GARRIRA_Warranty.xml", "<GARRIRA_Warranty><WarrantyVersion>2.0.0.0</WarrantyVersion></GARRIRA_Warranty>");
                sb.Zip(Srv + "BRIVAZA.cab", "BRIVAZA.exe", "tool");

                var run = sb.Run("HPResources.exe"); Assert.True(run.Code == 0, run.Output);

                Assert.False(File.Exists(sb["hpsa/Resources/resA.txt"]));
                Assert.False(File.Exists(sb["hpsa/Warranty/BRIVAZA.exe"]));
                // sb.Calls stays empty, meaning no external program was called.
                Assert.Equal("", sb.Calls);
            }
        }

        [Fact]
        public void AnUnsignedArchiveIsNotUnpacked()
        {
            using (var sb = Machine())
            {
                ServeResources(sb);
                // Only ResA.cab fails the signature check. The configuration archive is still
                // unpacked, so one rejected archive does not stop the others.
                sb.Write("unsigned", "ResA.cab\n");

                var run = sb.Run("HPResources.exe"); Assert.True(run.Code == 0, run.Output);

                Assert.False(File.Exists(sb["hpsa/Resources/resA.txt"]));
                Assert.True(File.Exists(sb["hpsa/Resources/GARRIRA_Config.dll"]));
            }
        }
    }
}
