using System.IO;
using Xunit;

namespace Suite.Tests
{
    /// <summary>005 DallaNex and 010 HPDeleteFFTemp: the tune-up tools and their report to the host.</summary>
    public class TuneUpToolsTests
    {
        const string Lad = "Users/user/AppData/Local/"; // the user's LocalAppData, which the start gives as the logon's LOCALAPPDATA

        /// <summary>
        /// Carriage returns are removed so the expected text can use \n alone.
        /// </summary>
        static string HostLog(Sandbox sb) => File.ReadAllText(sb["host.log"]).Replace("\r", "");

        [Fact]
        public void DallaNexEmptiesTheTempFolderAndReportsInTheInstalledLanguage()
        {
            using (var sb = new Sandbox())
            {
                sb.Write("Temp/a.txt", "a");
                sb.Write("Temp/sub/b.txt", "b");
                sb.Import("[HKLM\\Software\\MellaDor\\HPActiveSupport\\HPHC]\n\"Lang\"=\"fr-FR\"\n");

                Assert.Equal(0, sb.Run("DallaNex.exe").Code);

                // Files vanish at every depth, but the emptied subfolder stays.
                Assert.Empty(Directory.GetFiles(sb["Temp"], "*", SearchOption.AllDirectories));
                Assert.True(Directory.Exists(sb["Temp/sub"]));
                // The whole exchange is compared: register, subscribe, one result with code 0 and
                // the fr-FR text, then close.
                Assert.Equal("RegisterGARRIRAClient DallaNex\nSubscribe\nSendResult 0 Success \"Les fichiers temporaires ont été supprimés.\"\ncloseConnection\n", HostLog(sb));
            }
        }

        [Fact]
        public void DallaNexStopsWhenTheHostAsks()
        {
            using (var sb = new Sandbox())
            {
                sb.Write("Temp/a.txt", "a");
                // With host.stop present, the expected log has Stop and StopComplete in place of a
                // result, and the Temp file survives.
                sb.Write("host.stop", "");

                Assert.Equal(0, sb.Run("DallaNex.exe").Code);

                Assert.True(File.Exists(sb["Temp/a.txt"]));
                Assert.Equal("RegisterGARRIRAClient DallaNex\nSubscribe\nStop\nStopComplete\ncloseConnection\n", HostLog(sb));
            }
        }

        [Fact]
        public void HPDeleteFFTempEmptiesTheCacheOfEachProfile()
        {
            using (var sb = new Sandbox())
            {
                sb.Write(Lad + "Mozilla/Firefox/Profiles/a.default/Cache/f1", "1");
                sb.Write(Lad + "Mozilla/Firefox/Profiles/a.default/Cache/x/f2", "2");
                sb.Write(Lad + "Mozilla/Firefox/Profiles/b.work/Cache/f3", "3");
                sb.Write(Lad + "Mozilla/Firefox/Profiles/b.work/prefs.js", "keep");
                sb.Import("[HKLM\\Software\\MellaDor\\HPActiveSupport\\HPHC]\n\"Lang\"=\"en-US\"\n");

                Assert.Equal(0, sb.Run("HPDeleteFFTemp.exe").Code);

                // Only prefs.js may remain under LocalAppData. Files outside each profile's Cache
                // folder are kept, while the Cache files of both profiles go, including the nested
                // f2.
                Assert.Equal(new[] { sb[Lad + "Mozilla/Firefox/Profiles/b.work/prefs.js"] }, Directory.GetFiles(sb[Lad], "*", SearchOption.AllDirectories));
                Assert.True(Directory.Exists(sb[Lad + "Mozilla/Firefox/Profiles/a.default/Cache/x"]));
                Assert.Contains("SendResult 0 Success \"The Firefox cache was emptied.\"", HostLog(sb));
            }
        }

        [Fact]
        public void HPDeleteFFTempReportsAnErrorWithoutProfiles()
        {
            using (var sb = new Sandbox())
            {
                // Pointing LOCALAPPDATA at a folder that does not exist leaves no profiles to
                // find.
                sb.Import($"[HKCU\\Volatile Environment]\n\"LOCALAPPDATA\"=\"{sb.Dir}/none\"\n");

                // 255 is the low eight bits of -1, the code in the result line sent to the host.
                Assert.Equal(255, sb.Run("HPDeleteFFTemp.exe").Code);

                Assert.Contains("SendResult -1 Error \"The Firefox cache could not be emptied. Close Firefox and try again.\"", HostLog(sb));
            }
        }
    }
}
