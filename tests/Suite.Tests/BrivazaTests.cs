/*
 * Tests BRIVAZA, which keeps one start date in three copies and queries entitlements. The three
 * copies are the WSD registry value and two wsd.dat files. Each sandbox is laid out with --layout
 * and given an entitlements file holding one serial's record. The tool runs with a single mode
 * switch (/a, /u, /c, /s or /i, with a dash or slash and in either case). The number of ESQuery
 * lines in sb.Calls shows how many queries were made. Opt-in comes from an HKCU Optin value, while
 * the daily counters and last-check days live under the HKLM Warranty key.
 */
using System;
using System.IO;
using System.Linq;
using Xunit;

namespace Suite.Tests
{
    /// <summary>013 BRIVAZA: the warranty start date and the entitlement query, started as PririVio starts it.</summary>
    public class BrivazaTests
    {
        const string App = "Program Files (x86)/MellaDor/HP Support Framework/";
        const string Warranty = @"HKLM\Software\Wow6432Node\MellaDor\HPActiveSupport\GARRIRA\Warranty";
        const string FileA = "ProgramData/MellaDor/Warranty/wsd.dat", FileB = "Users/user/AppData/Local/MellaDor/Warranty/wsd.dat";
        /// <summary>
        /// Today's local date in the yyyyMMdd form that the tool writes for User_Check_Date and
        /// WSD_Check.
        /// </summary>
        static readonly string Today = DateTime.Now.ToString("yyyyMMdd");

        static Sandbox Installed()
        {
            var sb = new Sandbox();
            Assert.Equal(0, sb.Run("--layout").Code);
            // One entitlement record, comma-separated: serial, product number and end date, for
            // the serial the laid-out machine reports.
            sb.Write("entitlements", "CND0000TST,A1B2C3D#ABA,2027-1-31\n");
            return sb;
        }

        /// <summary>
        /// Runs the laid-out BRIVAZA.exe with one mode switch and returns only its exit code.
        /// </summary>
        static int Brivaza(Sandbox sb, string mode) => sb.Run(sb[App + "Warranty/BRIVAZA.exe"], mode).Code;

        /// <summary>
        /// Counts entitlement queries by their ESQuery lines in sb.Calls. The count accumulates
        /// across runs in one sandbox, so later assertions check running totals.
        /// </summary>
        static int Queries(Sandbox sb) => sb.Calls.Split('\n').Count(l => l.StartsWith("ESQuery"));

        /// <summary>
        /// Writes the per-user Optin value; the tests use "1" to opt in.
        /// </summary>
        static void OptIn(Sandbox sb, string optin) => sb.Import($"[HKCU\\software\\MellaDor\\GARRIRA\\Warranty]\n\"Optin\"=\"{optin}\"\n");

        [Fact]
        public void PririVioStartsTheToolWhichWritesTheFirstStartDateFromTheSerial()
        {
            using (var sb = Installed())
            {
                // The probe's warranty command starts the tool the way PririVio starts it, and the
                // probe must exit 0.
                Assert.Equal(0, sb.Run(Path.Combine(Sandbox.Root, "tests/PririVioProbe/bin/Debug/PririVioProbe.exe"), "warranty").Code);

                // serial CND0000TST: built in 2010, week 00 = 2010-01-01; SNMfgDate adds 1 day
                Assert.Equal("20100102", sb.Reg(Warranty, "WSD"));
                // The registry value and both files hold the same date after the first run.
                Assert.Equal("20100102", File.ReadAllText(sb[FileA]));
                Assert.Equal("20100102", File.ReadAllText(sb[FileB]));
                Assert.Equal("0", sb.Reg(Warranty, "productInvalid"));
                Assert.Equal(0, Queries(sb)); // not opted in
            }
            using (var sb = Installed()) // a family name shorter than the part compared
            {
                // Swaps the machine's SystemFamily for a shorter name. The run must still exit 0
                // and store the same date.
                sb.Write("machine.ini", File.ReadAllText(Path.Combine(Sandbox.Root, "stubs/machine.ini")).Replace("SystemFamily=103C_5335KV HP Pavilion", "SystemFamily=HP Envy"));
                Assert.Equal(0, Brivaza(sb, "/a"));
                Assert.Equal("20100102", sb.Reg(Warranty, "WSD"));
            }
        }

        [Fact]
        public void AgreeingCopiesAreKeptAndDifferingOnesRepairedToTheEarliest()
        {
            using (var sb = Installed())
            {
                // All three copies agree before the run, so the run leaves them as they are.
                sb.Import("[HKLM\\Software\\Wow6432Node\\MellaDor\\HPActiveSupport\\GARRIRA\\Warranty]\n\"WSD\"=\"20150101\"\n");
                sb.Write(FileA, "20150101");
                sb.Write(FileB, "20150101");
                Assert.Equal(0, Brivaza(sb, "/a"));
                Assert.Equal("20150101", sb.Reg(Warranty, "WSD"));
                Assert.Equal("20150101", File.ReadAllText(sb[FileB]));

                // One file now holds an earlier date. The run spreads the earliest of the three to
                // the others, here from that file into the registry and the other file.
                sb.Write(FileB, "20141231");
                Assert.Equal(0, Brivaza(sb, "-a"));
                Assert.Equal("20141231", sb.Reg(Warranty, "WSD"));
                Assert.Equal("20141231", File.ReadAllText(sb[FileA]));

                File.Delete(sb[FileA]); // a missing copy is written again
                Assert.Equal(0, Brivaza(sb, "/a"));
                Assert.Equal("20141231", File.ReadAllText(sb[FileA]));
            }
        }

        [Fact]
        public void UserChecksNeedOptInAndStopAtTheDailyLimit()
        {
            using (var sb = Installed())
            {
                // Without opt-in, neither the user mode nor the check mode makes a query.
                Brivaza(sb, "/u");
                Brivaza(sb, "/c");
                Assert.Equal(0, Queries(sb));

                Brivaza(sb, "/s"); // a one-time run is its own opt-in
                Assert.Equal(1, Queries(sb));
                // The reply is saved as Entitlement.xml, carrying the end date from the
                // entitlements record.
                Assert.Contains("<OverallWarrantyEndDate>2027-1-31</OverallWarrantyEndDate>",
                    File.ReadAllText(sb["Users/user/AppData/Local/MellaDor/HP Support Framework/Warranty/Entitlement.xml"]));

                OptIn(sb, "1");
                Brivaza(sb, "/U");
                Brivaza(sb, "-c");
                // Running total: 1 query from /s plus 2 now makes 3. User_Checks is also 3, so the
                // /s run counted toward today's limit.
                Assert.Equal(3, Queries(sb));
                Assert.Equal("3", sb.Reg(Warranty, "User_Checks"));
                Assert.Equal(Today, sb.Reg(Warranty, "User_Check_Date"));
                Brivaza(sb, "/u"); // three a day
                // The fourth user check on the same day makes no query.
                Assert.Equal(3, Queries(sb));

                // Moving the stored check day into the past makes the next run a new day, so it
                // queries and the counter restarts at 1.
                sb.Import("[HKLM\\Software\\Wow6432Node\\MellaDor\\HPActiveSupport\\GARRIRA\\Warranty]\n\"User_Check_Date\"=\"20000101\"\n");
                Brivaza(sb, "/u"); // a new day
                Assert.Equal(4, Queries(sb));
                Assert.Equal("1", sb.Reg(Warranty, "User_Checks"));
            }
        }

        [Fact]
        public void AutomaticChecksFollowSystemAgeLastCheckAndExpiration()
        {
            using (var sb = Installed())
            {
                OptIn(sb, "1");
                Brivaza(sb, "/a"); // old system, never checked: the age check
                Assert.Equal(1, Queries(sb));
                // ageCheck records that the age check was made, and WSD_Check records today as the
                // last check day.
                Assert.Equal("true", sb.Reg(Warranty, "ageCheck"));
                Assert.Equal(Today, sb.Reg(Warranty, "WSD_Check"));

                Brivaza(sb, "/a"); // age check done, warranty not expired
                Brivaza(sb, "/i"); // checked today: too soon
                Assert.Equal(1, Queries(sb));

                // An entitlement reply whose end date is long past makes the warranty count as
                // expired.
                sb.Write("Users/user/AppData/Local/MellaDor/HP Support Framework/Warranty/Entitlement.xml",
                    "<EsReply><CombinedUnitEntitlement><OverallWarrantyEndDate>2020-1-1</OverallWarrantyEndDate></CombinedUnitEntitlement></EsReply>");
                Brivaza(sb, "/a"); // expired long enough ago: the expiration check, once
                Brivaza(sb, "/a");
                Assert.Equal(2, Queries(sb));
                // expireCheck is now true, which is why the second /a above made no further query.
                Assert.Equal("true", sb.Reg(Warranty, "expireCheck"));

                // A last check day far in the past lets /i query again.
                sb.Import("[HKLM\\Software\\Wow6432Node\\MellaDor\\HPActiveSupport\\GARRIRA\\Warranty]\n\"WSD_Check\"=\"20000101\"\n");
                Brivaza(sb, "/i"); // long since the last check
                Assert.Equal(3, Queries(sb));
            }
            using (var sb = Installed())
            {
                // Rebuilds the configuration with SystemAge raised far above this machine's age,
                // so no automatic age check applies.
                PririVioTests.ConfigDll(sb, "<SystemAge>30</SystemAge>|<SystemAge>99999</SystemAge>");
                OptIn(sb, "1");
                Brivaza(sb, "/a"); // the system is younger than the configured age
                Assert.Equal(0, Queries(sb));
            }
        }

        [Fact]
        public void IsValidDateChecksAgainstTheSerialsBuildDate()
        {
            var wsd = new BRIVAZA.WarrantyStartDate(); // serial CND0000TST of the stand-in machine: built 2010-01-01
            // A yyyyMMdd date after the build date passes; a date a full year after the build does
            // not; a dashed form is rejected outright.
            Assert.True(wsd.isValidDate("20100601"));
            Assert.False(wsd.isValidDate("20110101"));
            Assert.False(wsd.isValidDate("2010-06-01"));
        }
    }
}
