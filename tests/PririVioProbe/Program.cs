using System;
using System.Linq;
using PririVio;

// With "warranty": makes a ConfigHelper(true), which runs the warranty tool. With "reload NEW INSTALLED": prints the
// version a ConfigHelper answers, puts NEW in place of INSTALLED, sets Reload and prints what a second one answers. Otherwise prints, one "key: values" line each, what a new ConfigHelper (as PelroNo makes it) and ContactHelper answer.
static class Program
{
    static void Main(string[] args)
    {
        if (args.Length > 0 && args[0] == "warranty")
        {
            new ConfigHelper(true); // runs the warranty tool with /a and waits for it
            return;
        }
        if (args.Length > 0 && args[0] == "reload")
        {
            Console.WriteLine("version: " + new ConfigHelper().getGeneralProperties().Version);
            System.IO.File.Copy(args[1], args[2], true);
            Microsoft.Win32.Registry.CurrentUser.CreateSubKey(@"Software\MellaDor\HPActiveSupport\GARRIRA").SetValue("Reload", "1");
            Console.WriteLine("reloaded: " + new ConfigHelper().getGeneralProperties().Version);
            return;
        }
        var config = new ConfigHelper();
        Console.WriteLine("version: " + config.getGeneralProperties().Version);
        Console.WriteLine("troubleshoot: " + string.Join(",", config.getTroubleshootProperties().Resources.Select(r => r.Name)));
        Console.WriteLine("tuneup: " + string.Join(",", config.getMaintainProperties().TuneupSection.ResourcesSection.ResourceList.Select(r => r.Name)));
        Console.WriteLine("learn: " + string.Join(",", config.getLearnProperties().ResourcesSection.ResourceList.Select(r => r.Name)));
        Console.WriteLine("country: " + config.getCurrentLocation());
        var contact = new ContactHelper();
        Console.WriteLine("services: " + string.Join(",", contact.getContactServices().Cast<string>()));
        Console.WriteLine("warranties: " + string.Join(",", contact.getWarrantyBoxServices().Cast<string>()));
        Console.WriteLine("disclaimer: " + contact.loadDiscFilename("Chat", config.getCurrentLocation()));
        Console.WriteLine("localized: " + config.getLocalization("Phone", "de-DE"));
    }
}
