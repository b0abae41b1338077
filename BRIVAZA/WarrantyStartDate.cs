/*
 * Works out a warranty start date by gathering candidate dates from a registry value, a list of
 * files and a helper program, comparing them, picking the earliest and writing the chosen date
 * back. The constructor reads the product number, model family and serial number through WMI.
 * setupValidDates fills allDates and validDates, and until it runs both lists are empty;
 * checkAllFilesPresent, checkDatesEqual, getMinDate, writeAll and deleteAll all read these lists.
 * checkEntitlementService decides whether an entitlement query should run, using the argument in
 * Arg, counters and flags in the registry Warranty key, and the opt-in values. When ASLInstalled
 * is set, registry and file writes go through ServiceInterface.
 */
using System;
using System.Diagnostics;
using System.Collections;
using System.Management;
using System.Globalization;
using Microsoft.Win32;
using System.Security.Principal;
using HP.SupportAssistant.ServiceManager.Interfaces;

namespace BRIVAZA
{
    class WarrantyStartDate
    {
      
        /// <summary>
        /// Only the character at index 1 of each argument constant is used; the check methods
        /// rebuild the accepted forms from it with a '/' or '-' prefix.
        /// </summary>
        private const string AUTOMATIC_ARG = "-a";
        private const string USER_ARG = "-u";
        private const string CONTACT_ARG = "-c";
        private const string WSD_INITIAL_ARG = "-i";
        private const string ONE_TIME_RUN_ARG = "-s";

        private const int USER_CHECK_DELTA = 1;
        private const int MIN_CHARS_MODEL_NAME = 11;
        /// <summary>
        /// The serial number holds a one-digit year at index 3 and a two-digit week at indexes 4
        /// and 5; extractYear and extractWeeks read them.
        /// </summary>
        private const int SERIAL_YEAR_INDEX = 3;
        private const int SERIAL_YEAR_LENGTH = 1;
        private const int SERIAL_WEEKS_INDEX = 4;
        private const int SERIAL_WEEKS_LENGTH = 2;
        private const int YEAR_2000 = 2000;

        /// <summary>
        /// Supplies the Gregorian calendar that is passed to the DateTime constructors below, so
        /// the dates that are built do not depend on the machine's culture.
        /// </summary>
        private DateTimeFormatInfo normDate = new CultureInfo("en-US").DateTimeFormat;

        private int minSystemAge;
        private int minDaysSinceLastCheck;
        private int maxUserChecksPerDay;
        private int minDaysPastExpiration;
        private int snDays;
        /// <summary>
        /// Sources whose stored date passed isValid; checkDatesEqual compares these with each
        /// other.
        /// </summary>
        private ArrayList validDates = new ArrayList();
        /// <summary>
        /// Every source that can be written: the registry entry, the writable files and the
        /// helper's date file. writeAll, deleteAll and getMinDate work over this list.
        /// </summary>
        private ArrayList allDates = new ArrayList();
        private bool wsdInitial;
        private string serialNumber=null;
        private string pNumber=null;
        private string systemFamily=null;
        private string arg;
        private bool isAgeCheck;
        private bool isExpireCheck;
        private string status;
        private string check;
        private string start;
        private string startSource;
        private string firstBoot;
        /// <summary>
        /// The registry-backed entry that readGARRIRA_Registry creates; it is always added to
        /// allDates, even when no value is stored.
        /// </summary>
        private GARRIRADate registryDate;
        private int lastCheck;
        private int systemAge;
        private int userChecks;
        /// <summary>
        /// Set to 1 when WMI gives no product or serial number, or when the serial number cannot be
        /// parsed; writeProductValidity stores it in the registry.
        /// </summary>
        private int exitCode;
        /// <summary>
        /// Starts true and is cleared only by getSNManufactureDate. writeAll reads it to decide
        /// whether to record an error value.
        /// </summary>
        private bool isSerialNumberValid = true;
        private string currentLocation;
        private int warrantyEnabled;
        private bool aslInstalled;

        /// <summary>
        /// System information is read first, so the serial and product numbers are set before any
        /// other method uses them. If isASLInstalled throws, ASLInstalled stays false and writes go
        /// directly to the registry and files.
        /// </summary>
        public WarrantyStartDate()
        {
            getSysInformation();
            try
            {
                ASLInstalled = isASLInstalled();
            }
            catch
            {
                ASLInstalled = false;
            }
        }

        public int MinSystemAge
        {
            get
            {
                return minSystemAge;
            }
            set
            {
                minSystemAge = value;
            }
        }

        public int MinDaysSinceLastCheck
        {
            get
            {
                return minDaysSinceLastCheck;
            }
            set
            {
                minDaysSinceLastCheck = value;
            }
        }

        public int MaxUserChecksPerDay
        {
            get
            {
                return maxUserChecksPerDay;
            }
            set
            {
                maxUserChecksPerDay = value;
            }
        }

        public int MinDaysPastExpiration
        {
            get
            {
                return minDaysPastExpiration;
            }
            set
            {
                minDaysPastExpiration = value;
            }
        }

        public int SNDays
        {
            get
            {
                return snDays;
            }
            set
            {
                snDays = value;
            }
        }

        public int WarrantyEnabled
        {
            get { return warrantyEnabled; }
            set { warrantyEnabled = value; }
        }

        public bool WSDInitial
        {
            get
            {
                return wsdInitial;
            }
            set
            {
                wsdInitial = value;
            }
        }

        public string CurrentLocation
        {
            get { return currentLocation; }
            set { currentLocation = value; }
        }

        public string Arg
        {
            get { return arg; }
            set { arg = value; }
        }

        public bool IsAgeCheck
        {
            get { return isAgeCheck; }
            set { isAgeCheck = value; }
        }
        public bool IsExpireCheck
        {
            get { return isExpireCheck; }
            set { isExpireCheck = value; }
        }

        public string Status
        {
            get { return status; }
            set { status = value; }
        }

        public string Check
        {
            get { return check; }
            set { check = value; }
        }

        public string Start
        {
            get { return start; }
            set { start = value; }
        }

        public string StartSource
        {
            get { return startSource; }
            set { startSource = value; }
        }

        public string FirstBoot
        {
            get { return firstBoot; }
            set { firstBoot = value; }
        }

        internal bool ASLInstalled
        {
            get { return aslInstalled; }
            set { aslInstalled = value; }
        }

        internal string SerialNumber
        {
            get { return serialNumber; }
            set { serialNumber = value; }
        }

        internal string ProductNumber
        {
            get { return pNumber; }
            set { pNumber = value; }
        }

        public bool IsSerialNumberValid
        {
            get
            {
                return isSerialNumberValid;
            }
        }

        /// <summary>
        /// Both lists are replaced here because readGARRIRA_Registry appends to them, so it has to
        /// run after the reset. Files that cannot be written are left out of allDates, but a file
        /// with a valid date is still added to validDates. The helper's date is added only when
        /// getCASLdate returns non-null, which happens only when the helper exits with code 0.
        /// </summary>
        public void setupValidDates(ArrayList fileLocations)
        {
            validDates = new ArrayList();
            allDates = new ArrayList();

            readGARRIRA_Registry("WSD");

            for (int i = 0; i < fileLocations.Count; i++)
            {
                GARRIRADate date = new GARRIRADate(fileLocations[i].ToString());
                if (date.isWritable())
                {
                    allDates.Add(date);
                }
                date.readDate();
                if (date.isValid())
                {
                    validDates.Add(date);
                }
            }
            GARRIRADate caslDate = getCASLdate();
            if (caslDate != null)
            {
                allDates.Add(caslDate);
                if (caslDate.isValid())
                {
                    validDates.Add(caslDate);
                }
            }

        }

        public bool checkAllFilesPresent()
        {
            // Every expected source must hold a valid date; a valid date in a read-only location
            // does not stand in for a missing one.
            foreach (GARRIRADate date in allDates)
            {
                if (!date.isValid())
                {
                    return false;
                }
            }
            return true;
        }

        public bool validDatesExist()
        {
            if (validDates.Count == 0)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// The first date is compared with every entry, itself included. With no valid dates,
        /// validDates[0] throws, and the catch makes the result false.
        /// </summary>
        public bool checkDatesEqual()
        {
            try
            {
                GARRIRADate firstDate = (GARRIRADate)validDates[0];

                for (int i = 0; i < validDates.Count; i++)
                {
                    GARRIRADate secondDate = (GARRIRADate)validDates[i];

                    if (!firstDate.compare(secondDate))
                    {
                        return false;
                    }
                }
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Any date later than the start value (year 9999, month 12, day 12) is ignored, and dates
        /// equal to default(DateTime) are skipped. If nothing smaller is found, or if anything
        /// throws, the method returns "00000000".
        /// </summary>
        public string getMinDate()
        {
            string output=null;

            try
            {
                DateTime minDate = new DateTime(9999, 12, 12);

                for (int i = 0; i < allDates.Count; i++)
                {
                    GARRIRADate date = (GARRIRADate)allDates[i];
                    DateTime dateTime = date.getDate();

                    if (!dateTime.Equals(default(DateTime)))
                    {
                        if (minDate.CompareTo(date.getDate()) > 0)
                        {
                            minDate = date.getDate();
                        }
                    }
                }
                // The start value is still unchanged only when no source supplied a usable date.
                if (minDate.CompareTo(new DateTime(9999, 12, 12, normDate.Calendar)) == 0)
                {
                    output = "00000000";
                }
                else
                {
                    output = new GARRIRADate(minDate).ToString();
                }
            }
            catch
            {
                output = "00000000";
            }
            return output;
        }

        /// <summary>
        /// Registry entries are filtered out because the registry is written separately through
        /// writeGARRIRA_Registry. isSerialNumberValid reflects only what getSNManufactureDate has
        /// found up to this call. After the registry and files are written, the date is also passed
        /// to the helper with type 2.
        /// </summary>
        public void writeAll(string date)
        {
            ArrayList temp = new ArrayList();

            for (int i = 0; i < allDates.Count; i++)
            {
                GARRIRADate hdate = (GARRIRADate)allDates[i];
                if (!hdate.isRegistryEntry())
                {
                    temp.Add(hdate.FileLocation);
                }
            }
            string[] fLocations = new string[temp.Count];

            for (int i = 0; i < fLocations.Length; i++)
            {
                fLocations[i] = temp[i].ToString();
            }
            if (!isSerialNumberValid)
            {
                writeGARRIRA_Registry("error","missing or invalid SN");
            }
            writeGARRIRA_Registry("WSD", date);
            if (ASLInstalled)
            {
                writeFileASL(date, fLocations);
            }
            else
            {
                writeAllFiles(fLocations, date);
            }
            callCASL(2, date);
        }

        /// <summary>
        /// The same file list is built as in writeAll. Each file is removed, the helper's key tree
        /// is removed, the helper is run with a fixed date, the local Warranty folder and log file
        /// are deleted, and finally the registry Warranty key is deleted.
        /// </summary>
        public void deleteAll()
        {
            string appData = Environment.GetEnvironmentVariable("localappdata");
            ArrayList temp = new ArrayList();

            for (int i = 0; i < allDates.Count; i++)
            {
                GARRIRADate hdate = (GARRIRADate)allDates[i];
                if (!hdate.isRegistryEntry())
                {
                    temp.Add(hdate.FileLocation);
                }
            }
            string[] fLocations = new string[temp.Count];

            for (int i = 0; i < fLocations.Length; i++)
            {
                fLocations[i] = temp[i].ToString();
            }

            for (int i = 0; i < fLocations.Length; i++)
            {
                // Paths that contain the mount marker are deleted through MountDrives, using the
                // folder name that extractMountFolder cuts out; all other paths are deleted with
                // File.Delete.
                if (fLocations[i] != null && fLocations[i].Contains("_mountBRIVAZA"))
                {
                    MountDrives mount = new MountDrives(extractMountFolder(fLocations[i]));
                    mount.DeleteFile();
                }
                else if (fLocations[i] != null)
                {
                    System.IO.File.Delete(fLocations[i]);
                }
            }
            try
            {
                // A missing key throws here, and the empty catch ignores it.
                Registry.LocalMachine.DeleteSubKeyTree("Software\\" + set64BitPath() + "MellaDor\\CASLExec");
            }
            catch { }

            callCASL(2, "20000101");

            // The folder is emptied before Directory.Delete is called, because Directory.Delete
            // without the recursive flag throws on a folder that is not empty.
            System.IO.DirectoryInfo directory = new System.IO.DirectoryInfo(appData + @"\MellaDor\HP Support Framework\Warranty\");
            if (directory.Exists)
            {
                System.IO.FileInfo[] directoryFiles = directory.GetFiles();
                foreach (System.IO.FileInfo file in directoryFiles)
                {
                    System.IO.File.Delete(file.FullName);
                }
                System.IO.Directory.Delete(appData + @"\MellaDor\HP Support Framework\Warranty\");
            }
            System.IO.File.Delete(appData + @"\MellaDor\HP Support Framework\warLog.xml");
            try
            {
                Registry.LocalMachine.DeleteSubKey(getRegPath() + "\\GARRIRA\\Warranty");
            }
            catch
            {
            }
        }

        /// <summary>
        /// A location that contains the mount marker followed by a backslash is written through
        /// MountDrives and then also with StreamWriter on the same path. If the MountDrives write
        /// throws, the StreamWriter write for that location is skipped.
        /// </summary>
        public void writeAllFiles(string[] fLocations, string date)
        {
            System.IO.StreamWriter directoryFile = null;

            // A location that fails is passed over; the later ones are still written.
            for (int i = 0; i < fLocations.Length; i++)
            {
                try
                {
                    string location = fLocations[i].ToString();

                    if (location.Contains("_mountBRIVAZA\\"))
                    {
                        MountDrives mount = new MountDrives(extractMountFolder(location));
                        mount.WriteFile(date);
                    }
                    directoryFile = new System.IO.StreamWriter(location);
                    directoryFile.Write(date);
                    directoryFile.Close();
                }
                catch
                {
                }
            }
        }

        /// <summary>
        /// The daily user-check counter is reset when no check date is stored, or when today's
        /// yyyyMMdd number is larger than the stored one; any later day gives a positive
        /// difference. The five reasons to run are combined with OR, and the result is then ANDed
        /// with the opt-in. The reset writes to the registry before any of the conditions are
        /// tested.
        /// </summary>
        public bool checkEntitlementService()
        {
            if (getUserCheckDate() == null || (Convert.ToInt64(getCurrentDate()) - Convert.ToInt64(getUserCheckDate()) > 0))
            {
                resetUserChecks();
            }
            systemAge = getSystemAge();
            lastCheck = getLastCheck();
            userChecks = getUserChecks();

            bool initialCheck, userCheck, contactCheck, automaticCheck, expirationCheck;

            string expiration = getExpiration();
            int daysPastExpiration = getDaysPastExpiration(expiration);

            // lastCheck is 10000 when no check has ever been recorded, so this test passes for any
            // threshold below 10000.
            initialCheck = (checkInitialArgument() && (lastCheck > minDaysSinceLastCheck));
            userCheck = checkUserArgument() && (userChecks < maxUserChecksPerDay);
            contactCheck = checkContactArgument() && (userChecks < maxUserChecksPerDay);
            // An automatic age check needs all of the following: the -a argument, a system older
            // than minSystemAge days, no user checks today, no ageCheck flag in the registry, and
            // enough days since the last check.
            automaticCheck = (checkAutoArgument() && (systemAge > minSystemAge) && (userChecks <= 0) && (!ageCheckPerformed()) &&
                (lastCheck > minDaysSinceLastCheck));
            expirationCheck = ((expiration != null) && checkAutoArgument() && (daysPastExpiration > minDaysPastExpiration) && (!expireCheckPerformed()) && 
                (!(userChecks > 0)));

            // The fields record which automatic reason fired and are read through IsAgeCheck and
            // IsExpireCheck; setAgeCheckPerformed and setExpireCheckPerformed write the matching
            // flags.
            isAgeCheck = automaticCheck;
            isExpireCheck = expirationCheck;

            bool runCheck = ((initialCheck || userCheck || contactCheck || automaticCheck || expirationCheck) && isOptinSet());
            return runCheck;
        }

        /// <summary>
        /// Only whether the value exists is tested; its content is ignored.
        /// </summary>
        private bool ageCheckPerformed()
        {
            string temp = readRegistryValueHKLM(getRegPath() + "\\GARRIRA\\Warranty", "ageCheck");
            if (temp != null)
            {
                return true;
            }
            return false;
        }

        private bool expireCheckPerformed()
        {
            string temp = readRegistryValueHKLM(getRegPath() + "\\GARRIRA\\Warranty", "expireCheck");
            if (temp != null)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Returns null when Entitlement.xml is missing, cannot be parsed, or lacks the end-date
        /// node; in that last case InnerText throws on the null node and the catch returns null.
        /// </summary>
        public string getExpiration()
        {
            string startFolder = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData);
            string expirationFile = startFolder + "\\MellaDor\\HP Support Framework\\Warranty\\Entitlement.xml";
            string expiration;

            if (System.IO.File.Exists(expirationFile))
            {
                try
                {
                    System.Xml.XmlDocument docNode = new System.Xml.XmlDocument();
                    docNode.Load(expirationFile);
                    System.Xml.XmlNode unitNode = docNode.SelectSingleNode("/EsReply/CombinedUnitEntitlement/OverallWarrantyEndDate");
                    expiration = unitNode.InnerText;
                }
                catch
                {
                    expiration = null;
                }
            }
            else
            {
                return null;
            }
            return expiration;
        }

        /// <summary>
        /// TimeSpan.Days truncates toward zero. For example, 10 days and 6 hours after the expiry
        /// date gives 10, and a date still in the future gives a negative number. A null expiration
        /// gives 0, which does not pass the test in checkEntitlementService for any non-negative
        /// threshold.
        /// </summary>
        public int getDaysPastExpiration(string expiration)
        {
            if (expiration == null)
            {
                return 0;
            }
            DateTime expirationDate = convertDateFromHPES(expiration);
            int daysFromExpire = Convert.ToDateTime(DateTime.Now, new CultureInfo("en-US")).Subtract(expirationDate).Days;

            return daysFromExpire;
        }

        /// <summary>
        /// The text is split on '-' and the first three fields are read as year, month and day;
        /// fields after the third are ignored.
        /// </summary>
        private DateTime convertDateFromHPES(string date)
        {
            char[] seperater = { '-' };
            string[] result = date.Split(seperater);

            int y = Convert.ToInt32(result[0]);
            int m = Convert.ToInt32(result[1]);
            int d = Convert.ToInt32(result[2]);

            DateTime conversion = new DateTime(y, m, d, normDate.Calendar);
            return conversion;
        }

        //WSD values

        public void readGARRIRA_Registry(string value)
        {
            // The registry entry is added to allDates before its value is read, so it takes part
            // in checkAllFilesPresent and getMinDate even when the value is missing or empty.
            registryDate = new GARRIRADate(true);
            allDates.Add(registryDate);

            string date = readRegistryValueHKLM(getRegPath() + "\\GARRIRA\\Warranty", value);

            if (date != null && date != "")
            {
                registryDate.setDate(date);
                if (registryDate.isValid())
                {
                    validDates.Add(registryDate);
                }
            }
        }

        /// <summary>
        /// When ASLInstalled is set, the value goes only to ServiceInterface, and the registry is
        /// not touched here. Unlike writeRegistryValueHKLM, errors from CreateSubKey or SetValue
        /// are not caught.
        /// </summary>
        public void writeGARRIRA_Registry(string value, string text)
        {
            if (ASLInstalled)
            {
                writeKeyASL(value, text);
                return;
            }
            RegistryKey writeClient = Registry.LocalMachine.CreateSubKey(getRegPath() + "\\GARRIRA\\Warranty");
            writeClient.SetValue(value, text);
        }

        public void writeKeyASL(string value, string text)
        {
            ServiceInterface ESInterface = new ServiceInterface();
            ESInterface.saveWarrantyKey(value, text);
        }

        public void writeFileASL(string date,string[] fLocations)
        {
            ServiceInterface ESInterface = new ServiceInterface();
            ESInterface.saveWarrantyDate(date,fLocations);
        }

        /// <summary>
        /// Returns null in three cases: the key is missing (OpenSubKey returns null), the value is
        /// missing (GetValue returns null), or access fails. Each case throws inside the try and is
        /// caught.
        /// </summary>
        public string readRegistryValueHKLM(string key, string value)
        {
            try
            {
                RegistryKey readClient = Registry.LocalMachine.OpenSubKey(key);
                string data = readClient.GetValue(value).ToString();

                return data;
            }
            catch
            {
                return null;
            }
        }

        private void writeRegistryValueHKLM(string subkey, string key, string value)
        {
			try
			{
				RegistryKey subKey = Registry.LocalMachine.CreateSubKey(subkey);
				subKey.SetValue(key,value);
			}
			catch{}
        }

        /// <summary>
        /// A stored value that is not numeric makes Convert.ToInt32 throw out of this method.
        /// </summary>
        public int getUserChecks()
        {
            string text = readRegistryValueHKLM(getRegPath() + "\\GARRIRA\\Warranty", "User_Checks");
            if (text != null)
            {
                return Convert.ToInt32(text);
            }
            return 0;
        }

        /// <summary>
        /// A stored "2" is written back as "3". When no count is stored yet, totalChecks stays 0
        /// and "0" is written.
        /// </summary>
        public void addUserCheck()
        {
            int totalChecks = 0;

            string text = readRegistryValueHKLM(getRegPath() + "\\GARRIRA\\Warranty", "User_Checks");
            if (text != null)
            {
                totalChecks = Convert.ToInt32(text) + USER_CHECK_DELTA;
            }
            writeGARRIRA_Registry("User_Checks", totalChecks.ToString());
        }

        public string getFirstBoot()
        {
            string date = readRegistryValueHKLM(getRegPath() + "\\GARRIRA\\Warranty", "firstBoot");
            return date;
        }

        public void setFirstBoot(string formatDate)
        {
            writeGARRIRA_Registry("firstBoot", formatDate);
        }

        /// <summary>
        /// Unlike the other settings, opt-in is written under HKEY_CURRENT_USER with a fixed path,
        /// without the Wow6432Node segment and without going through ServiceInterface.
        /// </summary>
        public void setOptin(string optin)
        {
            RegistryKey writeClient = Registry.CurrentUser.CreateSubKey("software\\MellaDor\\GARRIRA\\Warranty");
            writeClient.SetValue("Optin", optin);
        }

        public string getStart()
        {
            string date = readRegistryValueHKLM(getRegPath() + "\\GARRIRA\\Warranty", "WSD");
            return date;
        }

        public string getStartSource()
        {
            string date = readRegistryValueHKLM(getRegPath() + "\\GARRIRA\\Warranty", "WSD_Source");
            return date;
        }

        public void writeProductValidity()
        {
            writeGARRIRA_Registry("productInvalid", exitCode.ToString());
        }

        /// <summary>
        /// The -s argument forces "1" without reading the registry. A missing key, or a value that
        /// is not a string, throws inside the try and gives "0".
        /// </summary>
        public string getOptin()
        {
            try
            {
                if (checkRunOnce()) 
                {
                    return "1";
                }
                RegistryKey readClient = Registry.CurrentUser.OpenSubKey("software\\MellaDor\\GARRIRA\\Warranty");

                Object optin = readClient.GetValue("Optin");

                if (optin == null)
                {
                    return "0";
                }
                return (string)optin;
            }
            catch
            {
                return "0";
            }
        }

        public string getOneTimeRunOptin()
        {
            try
            {
                if (checkRunOnce())
                {
                    return "1";
                }
                RegistryKey readClient = Registry.CurrentUser.OpenSubKey("software\\MellaDor\\GARRIRA\\Warranty");
                Object optin = readClient.GetValue("OptinOnce");

                if (optin == null)
                {
                    return "0";
                }
                return (string)optin;
            }
            catch
            {
                return "0";
            }
        }

        /// <summary>
        /// "1" or any other non-zero integer counts as opted in. A stored value that is not an
        /// integer makes Convert.ToInt32 throw out of this method.
        /// </summary>
        public bool isOptinSet()
        {
            return Convert.ToBoolean(Convert.ToInt32(getOptin())) || Convert.ToBoolean(Convert.ToInt32(getOneTimeRunOptin()));
        }

        /// <summary>
        /// An empty value is turned into null, so callers treat it the same as a missing value.
        /// </summary>
        public string getUserCheckDate()
        {
            string text = readRegistryValueHKLM(getRegPath() + "\\GARRIRA\\Warranty", "User_Check_Date");
            if (text == "")
            {
                return null;
            }
            return text;
        }

        public void setUserCheckDate()
        {
            writeGARRIRA_Registry("User_Check_Date", getCurrentDate());
        }

        public void setAgeCheckPerformed()
        {
            writeGARRIRA_Registry("ageCheck", "true");
        }

        public void setExpireCheckPerformed()
        {
            writeGARRIRA_Registry("expireCheck", "true");
        }

        public void resetUserChecks()
        {
            writeGARRIRA_Registry("User_Checks", "0");
        }

        public bool isUserCheck()
        {
            return (checkUserArgument() || checkContactArgument());
        }

        /// <summary>
        /// Applies the same daily reset as checkEntitlementService, but only when a check date is
        /// stored. Access is then allowed while today's count is below maxUserChecksPerDay.
        /// </summary>
        public bool canUserAccessService()
        {
            string temp = getUserCheckDate();
            if (temp != null)
            {
                if (Convert.ToInt64(getCurrentDate()) - Convert.ToInt64(temp) > 0)
                {
                    resetUserChecks();
                }
            }
            if (getUserChecks() < maxUserChecksPerDay)
            {
                return true;
            }
            return false;
        }

        internal static string getRegPath()
        {
            return "Software\\" + set64BitPath() + "MellaDor\\HPActiveSupport";
        }

        /// <summary>
        /// IntPtr.Size is 8 in a 64-bit process. In that case the Wow6432Node segment is added to
        /// the key path.
        /// </summary>
        private static string set64BitPath()
        {
            try
            {
                if (IntPtr.Size == 8)
                {
                    return "Wow6432Node\\";
                }
                return "";
            }
            catch
            {
                return "";
            }
        }

        public string performESQuery()
        {
            ESQuery test = new ESQuery(serialNumber, pNumber, CurrentLocation, "GARRIRA", "YOUR_ES_PASSWORD");
            return test.Reply;
        }

        public string performESQuery(string testSN, string testPN)
        {
            ESQuery test = new ESQuery(testSN, testPN, CurrentLocation, "GARRIRA", "YOUR_ES_PASSWORD");
            return test.Reply;
        }

        /// <summary>
        /// The format is checked first. The text is then rejected when the serial-derived
        /// manufacture date M is earlier than the text's date minus 180 days. For example, a date
        /// of M+200 gives M+20, which is later than M, so the text is invalid; a date of M+100
        /// gives M-80, so it is valid. If no manufacture date is available, only the format
        /// decides.
        /// </summary>
        public bool isValidDate(string text)
        {
            GARRIRADate date = new GARRIRADate();
            bool isValid = date.isValidDate(text);
            if (isValid)
            {
                string svDate = getSNManufactureDate();
                if(svDate.Equals("00000000"))
                {
                    return isValid;
                }
                GARRIRADate manufactureDate = new GARRIRADate();
                manufactureDate.setDate(svDate);

                GARRIRADate warrantyDate = new GARRIRADate();
                warrantyDate.setDate(text);

                int hardCodedValidDays = -180;

                DateTime temp = manufactureDate.getDate();
                int i = temp.CompareTo(warrantyDate.getDate().AddDays(hardCodedValidDays));
                if (i < 0)
                {
                    isValid = false;
                }
            }
            return isValid;
        }

        /// <summary>
        /// The week-based date is moved by SNDays. When the serial number is null or cannot be
        /// parsed, the method falls through: isSerialNumberValid is cleared and "00000000" is
        /// returned, and a parse failure also sets exitCode.
        /// </summary>
        public string getSNManufactureDate()
        {
            try
            {
                if (serialNumber != null)
                {
                    GARRIRADate date = new GARRIRADate();
                    date.setDate(GARRIRADate.weeksToDate(extractYear(serialNumber), extractWeeks(serialNumber)));
                    date.addDays(SNDays);

                    return date.ToString();
                }

            }
            catch
            {
                exitCode = 1;
            }
            isSerialNumberValid = false;
            return "00000000";
        }

        private void getSysInformation()
        {
            ManagementObjectCollection objCol = wmiCall("wmi", "Select * from MS_SystemInformation");

            // A failed query gives null and leaves the values unset.
            foreach (ManagementObject obj in (IEnumerable)objCol ?? new ManagementObject[0])
            {
                // When the query returns several objects, the values from the last one are kept.
                pNumber = obj["SystemSKU"].ToString();
                // Only the first 11 characters of the family name are kept for the model
                // comparison; a shorter name is kept whole.
                systemFamily = obj["SystemFamily"].ToString();
                systemFamily = systemFamily.Substring(0, Math.Min(MIN_CHARS_MODEL_NAME, systemFamily.Length));
            }

            objCol = wmiCall("cimv2","Select * from Win32_BIOS");

            foreach (ManagementObject obj in (IEnumerable)objCol ?? new ManagementObject[0])
                {
                    serialNumber= obj["SerialNumber"].ToString();
                }

            // The values stay null when a query fails, which leaves exitCode at 1.
            if (pNumber == null || serialNumber == null) 
            {
                exitCode = 1;

            }
        }

        /// <summary>
        /// A year digit of 5 gives 2005. Digits 0 to 2 give 2000 to 2002, which the next step moves
        /// to 2010 to 2012. A character that is not a digit throws FormatException.
        /// </summary>
        public int extractYear(string sn)
        {
            int year = Convert.ToInt32(sn.Substring(SERIAL_YEAR_INDEX, SERIAL_YEAR_LENGTH));
            
            year += YEAR_2000;
            if(year < 2003)
            { 
                year += 10;
            }

            return year;
        }

        public int extractWeeks(string sn)
        {
            int day = Convert.ToInt32(sn.Substring(SERIAL_WEEKS_INDEX, SERIAL_WEEKS_LENGTH));
            return day;
        }

        /// <summary>
        /// Returns the whole days since the WSD_Check date. When no date is stored it returns
        /// 10000, so an absent record never blocks a check.
        /// </summary>
        private int getLastCheck()
        {
            string date = readRegistryValueHKLM(getRegPath() + "\\GARRIRA\\Warranty", "WSD_Check");
            if (date != null)
            {
                GARRIRADate lastCheckDate = new GARRIRADate();
                lastCheckDate.setDate(date);
                return Convert.ToDateTime(DateTime.Now, new CultureInfo("en-US")).Subtract(lastCheckDate.getDate()).Days;
            }
            return 10000;
        }

        /// <summary>
        /// Unlike getSNManufactureDate, SNDays is not added here. Any failure gives 0, which does
        /// not pass the systemAge &gt; minSystemAge test for a non-negative minimum.
        /// </summary>
        private int getSystemAge()
        {
            int systemAge;
            try
            {
                GARRIRADate systemDate = new GARRIRADate();
                systemDate.setDate(GARRIRADate.weeksToDate(extractYear(serialNumber), extractWeeks(serialNumber)));
                GARRIRADate currentDate = new GARRIRADate();
                currentDate.setDate(getCurrentDate());

                systemAge = currentDate.getDate().Subtract(systemDate.getDate()).Days;
            }
            catch
            {
                systemAge = 0;
            }

            return systemAge;
        }

        /// <summary>
        /// Convert.ToDateTime returns the same local time. The date is formatted as an eight-digit
        /// yyyyMMdd string, which callers compare as a number.
        /// </summary>
        public string getCurrentDate()
        {
            DateTime currentDate = Convert.ToDateTime(DateTime.Now, new CultureInfo("en-US"));
            string formatDate = currentDate.ToString("yyyyMMdd",new CultureInfo("en-US"));

            return formatDate;
        }

        /// <summary>
        /// Returns null when building or running the query throws; getSysInformation handles null
        /// by looping over an empty array.
        /// </summary>
        private static ManagementObjectCollection wmiCall(string nSpace, string query)
        {
            try
            {
                ManagementScope scope = new ManagementScope(@"\\localhost\root\" + nSpace);
                ObjectQuery objQuery = new ObjectQuery(query);
                ManagementObjectSearcher objSearcher = new ManagementObjectSearcher(scope, objQuery);
                ManagementObjectCollection objCol = objSearcher.Get();

                return objCol;
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// The argument must match the whole string, so "-i", "/i", "-I" and "/I" are accepted, and
        /// "-i x" is not.
        /// </summary>
        private bool checkInitialArgument()
        {
            if (arg != null)
            {
                if (arg.Equals("/" + WSD_INITIAL_ARG[1]) || arg.Equals("/" + Char.ToUpper(WSD_INITIAL_ARG[1])) ||
                    arg.Equals("-" + WSD_INITIAL_ARG[1]) || arg.Equals("-" + Char.ToUpper(WSD_INITIAL_ARG[1])))
                {
                    return true;
                }
            }
            return false;
        }

        private bool checkContactArgument()
        {
            if (arg != null)
            {
                if (arg.Equals("/" + CONTACT_ARG[1]) || arg.Equals("/" + Char.ToUpper(CONTACT_ARG[1])) ||
                    arg.Equals("-" + CONTACT_ARG[1]) || arg.Equals("-" + Char.ToUpper(CONTACT_ARG[1])))
                {
                    return true;
                }
            }
            return false;
        }

        private bool checkAutoArgument()
        {
            if (arg != null)
            {
                if (arg.Equals("/" + AUTOMATIC_ARG[1]) || arg.Equals("/" + Char.ToUpper(AUTOMATIC_ARG[1])) ||
                    arg.Equals("-" + AUTOMATIC_ARG[1]) || arg.Equals("-" + Char.ToUpper(AUTOMATIC_ARG[1])))
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// The -s argument also counts as a user check, in addition to the four forms of -u.
        /// </summary>
        private bool checkUserArgument()
        {
            if (checkRunOnce() || (arg != null && (arg.Equals("/" + USER_ARG[1]) || arg.Equals("/" + Char.ToUpper(USER_ARG[1])) ||
                arg.Equals("-" + USER_ARG[1]) || arg.Equals("-" + Char.ToUpper(USER_ARG[1])))))
            {
                return true;
            }
            return false;
        }

        public bool checkRunOnce()
        {
            if (arg != null)
            {
                if (arg.Equals("/" + ONE_TIME_RUN_ARG[1]) || arg.Equals("/" + Char.ToUpper(ONE_TIME_RUN_ARG[1])) ||
                    arg.Equals("-" + ONE_TIME_RUN_ARG[1]) || arg.Equals("-" + Char.ToUpper(ONE_TIME_RUN_ARG[1])))
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Type 1 passes "1" as the argument, type 2 passes "2" followed by a space and the date,
        /// and any other type passes an empty argument. The program runs only when CASLExec.exe
        /// exists under the main app path, CaslVer.exe exists in either Program Files location, the
        /// model family matches, and no Invalid value is present. The call blocks until the program
        /// exits and returns its exit code; otherwise it returns -1.
        /// </summary>
        private int callCASL(int type, string date)
        {
            string caslFile = getMainAppPath() + "Warranty\\CASLExec.exe";
            string caslProductFile = Environment.GetEnvironmentVariable("ProgramFiles") + "\\MellaDor\\Shared\\CaslVer.exe";
            string caslProductFileAlt = Environment.GetEnvironmentVariable("ProgramFiles") + " (x86)\\MellaDor\\Shared\\CaslVer.exe";

            string passDate = "";
            if (type == 1)
            {
                passDate = type.ToString();
            }
            else if (type == 2)
            {
                passDate = type + " " + date;
            }
            if (System.IO.File.Exists(caslFile))
            {
                if (System.IO.File.Exists(caslProductFile) || System.IO.File.Exists(caslProductFileAlt))
                {
                    if (isValidCaslProduct() && isCaslOutputValid())
                    {
                        ProcessStartInfo caslStartInfo = new ProcessStartInfo();
                        caslStartInfo.FileName = caslFile;
                        caslStartInfo.Arguments = passDate;
                        caslStartInfo.WindowStyle = ProcessWindowStyle.Hidden;

                        Process caslProc = new Process();
                        caslProc.StartInfo = caslStartInfo;
                        caslProc.Start();
                        caslProc.WaitForExit();

                        return caslProc.ExitCode;
                    }
                }
            }
            return -1;
        }

        /// <summary>
        /// systemFamily holds at most 11 characters, because getSysInformation trims it, so the two
        /// fixed values are compared against that shortened name.
        /// </summary>
        private bool isValidCaslProduct()
        {
            if (systemFamily.Equals("103C_5336AN") || systemFamily.Equals("103C_5335KV"))
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Only an Invalid value that is present blocks the helper. A missing key makes OpenSubKey
        /// return null, which throws, and the catch returns true.
        /// </summary>
        private bool isCaslOutputValid()
        {
            try
            {
				
                RegistryKey readClient = Registry.LocalMachine.OpenSubKey("Software\\" + set64BitPath() + "MellaDor\\CASLExec");

                Object isInvalidOutput = readClient.GetValue("Invalid");
                if (isInvalidOutput != null)
                {
                    return false;
                }
                return true;
            }
            catch 
            {
                return true;
            }
        }

        /// <summary>
        /// This local exitCode hides the field, so the helper's result never changes the value that
        /// writeProductValidity stores. The date file is read only after the helper exits with code
        /// 0.
        /// </summary>
        private GARRIRADate getCASLdate()
        {
			int exitCode = callCASL(1, "");
			if (exitCode == 0)
			{
            string caslDate = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData);
            caslDate += @"\MellaDor\HP Support Framework\Warranty\HPCASL.dat";
            GARRIRADate caslRead = new GARRIRADate(caslDate);
            caslRead.readDate();
            return caslRead;

        }
			return null;
			
        }

        /// <summary>
        /// The registry Path value is used unchanged, and callCASL appends "Warranty\\CASLExec.exe"
        /// to it. When no value is found or the read fails, the method returns the running
        /// executable's folder with a trailing backslash.
        /// </summary>
        public static string getMainAppPath()
        {
            try
            {
                RegistryKey readClient = Registry.LocalMachine.OpenSubKey("Software\\" + set64BitPath() + "MellaDor\\HPActiveSupport");

                Object path = readClient.GetValue("Path");

                if(path == null)
                {
                    return System.Windows.Forms.Application.ExecutablePath.Substring(0, System.Windows.Forms.Application.ExecutablePath.LastIndexOf("\\")) + "\\";
                }
                return (string)path;
            }
            catch
            {
                return System.Windows.Forms.Application.ExecutablePath.Substring(0, System.Windows.Forms.Application.ExecutablePath.LastIndexOf("\\")) + "\\"; 
            }
        }

        /// <summary>
        /// Returns true whenever a ServiceInterface can be constructed. If the constructor throws,
        /// the exception reaches the caller's catch, which sets ASLInstalled to false.
        /// </summary>
        public bool isASLInstalled()
        {
            ServiceInterface ESInterface = new ServiceInterface();

            return true;
        }

        /// <summary>
        /// The first three characters are skipped, and the text up to the mount marker is returned;
        /// for "X:\\abc_mountBRIVAZA\\f", this gives "abc".
        /// </summary>
        private string extractMountFolder(string folderName)
        {
            int begin = 3;

            return (folderName.Substring(begin,folderName.IndexOf("_mountBRIVAZA") - begin));
        }
    }
}
