using System;
using System.Globalization;
using System.IO;

namespace BRIVAZA
{
    /// <summary>
    /// A warranty start date kept as yyyyMMdd text, read from a backup file, the registry entry or
    /// set directly.
    /// </summary>
    class GARRIRADate
    {
        private const string FORMAT = "yyyyMMdd";
        private static readonly CultureInfo culture = new CultureInfo("en-US");

        private string date;
        private readonly string fileLocation;
        private readonly bool registryEntry;

        public GARRIRADate()
        {
        }

        public GARRIRADate(string fileLocation)
        {
            this.fileLocation = fileLocation;
        }

        public GARRIRADate(bool registryEntry)
        {
            this.registryEntry = registryEntry;
        }

        public GARRIRADate(DateTime dateTime)
        {
            date = dateTime.ToString(FORMAT, culture);
        }

        public string FileLocation
        {
            get { return fileLocation; }
        }

        public bool isRegistryEntry()
        {
            return registryEntry;
        }

        /// <summary>A backup file can be written when its folder can be made and the file is not read-only.</summary>
        public bool isWritable()
        {
            try
            {
                Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(fileLocation)));
                return !File.Exists(fileLocation) || (File.GetAttributes(fileLocation) & FileAttributes.ReadOnly) == 0;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>Reads the date text of the backup file, if there is one.</summary>
        public void readDate()
        {
            try
            {
                if (File.Exists(fileLocation))
                    date = File.ReadAllText(fileLocation).Trim();
            }
            catch
            {
                date = null;
            }
        }

        public void setDate(string yyyyMMdd)
        {
            date = yyyyMMdd;
        }

        public bool isValid()
        {
            return isValidDate(date);
        }

        public bool isValidDate(string text)
        {
            DateTime parsed;
            return text != null && DateTime.TryParseExact(text, FORMAT, culture, DateTimeStyles.None, out parsed);
        }

        /// <summary>The date, or default(DateTime) when there is no valid one.</summary>
        public DateTime getDate()
        {
            DateTime parsed;
            return date != null && DateTime.TryParseExact(date, FORMAT, culture, DateTimeStyles.None, out parsed) ? parsed : default(DateTime);
        }

        public bool compare(GARRIRADate other)
        {
            return getDate().Equals(other.getDate());
        }

        public void addDays(int days)
        {
            date = getDate().AddDays(days).ToString(FORMAT, culture);
        }

        /// <summary>The first day of the given week of the year (week 1 starts on January 1).</summary>
        public static string weeksToDate(int year, int weeks)
        {
            return new DateTime(year, 1, 1).AddDays(7 * Math.Max(weeks - 1, 0)).ToString(FORMAT, culture);
        }

        public override string ToString()
        {
            return date ?? "";
        }
    }
}
