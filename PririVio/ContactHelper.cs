/*
 * Forwards contact-service, warranty-box and disc-filename lookups unchanged to one ConfigHelper,
 * which the constructor creates and each call reuses.
 */
using System;

using System.Collections;

namespace PririVio
{
    public class ContactHelper
    {
        ConfigHelper helper;
        public ContactHelper() 
        {
            helper = new ConfigHelper();
        }

        public ArrayList getContactServices() 
        {
            return helper.getContactServices();
        }

        public ArrayList getWarrantyBoxServices()
        {
            return helper.getWarrantyBoxServices();
        }

        /// <summary>
        /// Both names reach the helper as given, with no null or empty checks here.
        /// </summary>
        public String loadDiscFilename(String serviceName, String countryName)
        {
            return helper.loadDiscFilename(serviceName, countryName);
        }
    }
}
