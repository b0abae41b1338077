using System;
using System.Collections;
using System.IO;
using System.Runtime.CompilerServices;
using PririVio;

[assembly: InternalsVisibleTo("Suite.Tests")]

namespace BRIVAZA
{
    static class Program
    {
        /// <summary>
        /// BRIVAZA.exe -a|-u|-c|-i|-s (or /a…): keeps one warranty start date in the registry and the
        /// backup files, then asks the entitlement service when the check rules say so.
        /// </summary>
        static int Main(string[] args)
        {
            WarrantyStartDate wsd = new WarrantyStartDate();
            wsd.Arg = args.Length > 0 ? args[0] : null;

            // Thresholds, backup locations and the initial-date rule come from the configuration.
            ConfigHelper config = new ConfigHelper();
            Warranty settings = config.getWarrantyProperties();
            wsd.MinSystemAge = Convert.ToInt32(settings.CheckRule.SystemAge);
            wsd.MinDaysSinceLastCheck = Convert.ToInt32(settings.CheckRule.LastCheck);
            wsd.MaxUserChecksPerDay = Convert.ToInt32(settings.CheckRule.UserChecks);
            wsd.MinDaysPastExpiration = Convert.ToInt32(settings.CheckRule.MinExpiration);
            wsd.SNDays = Convert.ToInt32(settings.SNMfgDate);
            wsd.WSDInitial = settings.WSDInitial == "1";
            wsd.CurrentLocation = config.getCurrentLocation();
            ArrayList backups = new ArrayList();
            foreach (string backup in settings.WSDBackup)
                backups.Add(Environment.ExpandEnvironmentVariables(backup));

            // One start date everywhere: the first one from the serial (or today), a disagreement
            // or a missing copy repaired to the earliest.
            wsd.setupValidDates(backups);
            if (!wsd.validDatesExist())
                wsd.writeAll(wsd.WSDInitial ? wsd.getSNManufactureDate() : wsd.getCurrentDate());
            else if (!wsd.checkAllFilesPresent() || !wsd.checkDatesEqual())
                wsd.writeAll(wsd.getMinDate());

            if (wsd.checkEntitlementService())
            {
                string folder = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\\MellaDor\\HP Support Framework\\Warranty\\";
                Directory.CreateDirectory(folder);
                File.WriteAllText(folder + "Entitlement.xml", wsd.performESQuery());
                wsd.writeGARRIRA_Registry("WSD_Check", wsd.getCurrentDate());
                if (wsd.isUserCheck())
                {
                    wsd.addUserCheck();
                    wsd.setUserCheckDate();
                }
                if (wsd.IsAgeCheck)
                    wsd.setAgeCheckPerformed();
                if (wsd.IsExpireCheck)
                    wsd.setExpireCheckPerformed();
            }

            wsd.writeProductValidity();
            return Convert.ToInt32(wsd.readRegistryValueHKLM(WarrantyStartDate.getRegPath() + "\\GARRIRA\\Warranty", "productInvalid"));
        }
    }
}
