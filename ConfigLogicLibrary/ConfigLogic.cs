using System.Collections;
using System.Xml;

namespace ConfigLogicLibrary
{
    /// <summary>
    /// Country-specific lists of the configuration: contact services, warranty-box services, the
    /// disclaimer of a service and localized strings, read from the embedded Countries.xml. A
    /// country not listed takes the entry whose code is "*".
    /// </summary>
    public class ConfigLogic
    {
        private readonly XmlDocument data = new XmlDocument();

        public ConfigLogic()
        {
            using (var stream = typeof(ConfigLogic).Assembly.GetManifestResourceStream("Countries.xml"))
                data.Load(stream);
        }

        public ArrayList loadServices(string country)
        {
            return list(country, "Service");
        }

        public ArrayList loadWarranties(string country)
        {
            return list(country, "Warranty");
        }

        /// <summary>The disclaimer file of a service in a country, or "" when it has none.</summary>
        public string loadDiscFilename(string serviceName, string countryName)
        {
            XmlElement service = (XmlElement)countryNode(countryName).SelectSingleNode("Service[. = $name]".Replace("$name", quote(serviceName)));
            return service != null ? service.GetAttribute("disclaimer") : "";
        }

        /// <summary>The text of a name in a locale, else in en-US, else the name itself.</summary>
        public string getLocalization(string name, string locale)
        {
            XmlNode text = data.SelectSingleNode("/ConfigLogic/Localization[@name=" + quote(name) + "]/Text[@locale=" + quote(locale) + "]")
                ?? data.SelectSingleNode("/ConfigLogic/Localization[@name=" + quote(name) + "]/Text[@locale='en-US']");
            return text != null ? text.InnerText : name;
        }

        private ArrayList list(string country, string element)
        {
            ArrayList result = new ArrayList();
            foreach (XmlNode node in countryNode(country).SelectNodes(element))
                result.Add(node.InnerText);
            return result;
        }

        private XmlNode countryNode(string country)
        {
            return data.SelectSingleNode("/ConfigLogic/Country[@code=" + quote(country ?? "") + "]")
                ?? data.SelectSingleNode("/ConfigLogic/Country[@code='*']");
        }

        private static string quote(string text)
        {
            return text.Contains("'") ? "\"" + text + "\"" : "'" + text + "'";
        }
    }
}
