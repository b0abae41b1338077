// Stand-in for the support library's service (HP.SupportAssistant.ServiceManager), through which the
// warranty tool stores its warranty values: keys go to HKLM Software\[Wow6432Node\]MellaDor\
// HPActiveSupport\GARRIRA\Warranty (Wow6432Node in a 64-bit process, where the tool reads them back),
// the date into each backup file.
using System;
using System.IO;
using Microsoft.Win32;

namespace HP.SupportAssistant.ServiceManager.Interfaces
{
    public class ServiceInterface
    {
        public void saveWarrantyKey(string name, string text)
        {
            string key = @"Software\" + (IntPtr.Size == 8 ? @"Wow6432Node\" : "") + @"MellaDor\HPActiveSupport\GARRIRA\Warranty";
            using (RegistryKey warranty = Registry.LocalMachine.CreateSubKey(key))
                warranty.SetValue(name, text);
        }

        public void saveWarrantyDate(string date, string[] locations)
        {
            foreach (string location in locations)
            {
                Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(location)));
                File.WriteAllText(location, date);
            }
        }
    }
}
