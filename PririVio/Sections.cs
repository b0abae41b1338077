/*
 * Plain field-only classes that hold the parsed configuration, one per section, with nested
 * classes for subsections. Apart from Troubleshoot.getResource, they carry no logic, and callers
 * fill and read the public fields directly. The tune-up runner walks Maintain's tune-up resource
 * list and, for each name, looks up the matching Troubleshoot resource to learn its Path and
 * Command. The two sections are joined only by Name.
 */
using System.Collections;

namespace PririVio
{
    /// <summary>GENERAL section of the configuration.</summary>
    public class General
    {
        public string Name;
        public string Version;
        public string Date;
        public ArrayList Products;
    }

    /// <summary>WARRANTY section: the warranty tool's settings.</summary>
    public class Warranty
    {
        public string Button;
        public string SNMfgDate;
        public string WSDInitial;
        public string Duration;
        public string Grace;
        public ArrayList WarIds;
        public ArrayList WSDBackup;
        public EWSCheckRule CheckRule;

        public class WarID
        {
            public string ID;
            public string DispWarranty;
            public string TitleWar;
        }

        /// <summary>When the entitlement service is asked (HPEWSCheckRule).</summary>
        public class EWSCheckRule
        {
            public string LastCheck;
            public string SystemAge;
            public string UserChecks;
            public string MinExpiration;
        }
    }

    /// <summary>TROUBLESHOOT section: the resources (tools, help topics, links) that passed the filters.</summary>
    public class Troubleshoot
    {
        public Resource[] Resources;

        /// <summary>The resource with that Name, or null.</summary>
        public Resource getResource(string name)
        {
            // A linear scan returns the first resource whose Name equals name exactly, so later
            // duplicates are never reached. The comparison is ordinal and case-sensitive, unlike
            // the opt-in matching in Program, so a tune-up name must match its troubleshoot
            // entry's case. Resources must be set, since foreach over null throws.
            foreach (Resource res in Resources)
            {
                if (res.Name == name)
                    return res;
            }
            return null;
        }

        public class Resource
        {
            public string Name;
            public string Title;
            public string Description;
            public string Type;
            /// <summary>
            /// Program treats an empty string here as the application's own Resources folder; any
            /// other value is resolved through getExecutablePath.
            /// </summary>
            public string Path;
            /// <summary>
            /// Program reads both the executable name and its arguments from this one string.
            /// </summary>
            public string Command;
            public string Duration;
            public string CustomUI;
            public string Reboot;
            public string IconType;
            public string Confirmation;
            public string InfoTopicID;
            public string SelfReporting;
            public ArrayList Categories;
            public ArrayList Children;
        }
    }

    /// <summary>MAINTAIN section: analysis, tune-up, history and categories.</summary>
    public class Maintain
    {
        public Analysis AnalysisSection;
        public Tuneup TuneupSection;
        public Categories CategoriesSection;

        public class Analysis
        {
            public string ACUpdates;
            public string HPUUpdates;
            public string Frequency;
            public string ACTimeout;
            public string HPUTimeout;
            public string HPURetry;
            public string GARRIRARetry;
            public string GAScanFreq;
            public string GAScanType;
        }

        public class Tuneup
        {
            public string Feature;
            public string Frequency;
            public Resources ResourcesSection;

            public class Resources
            {
                /// <summary>
                /// Array order is run order: the runner starts these one at a time in this
                /// sequence, each waiting for the previous one to exit.
                /// </summary>
                public Resource[] ResourceList;

                public class Resource
                {
                    /// <summary>
                    /// Passed to Troubleshoot.getResource; the resource found is then checked
                    /// against the registry opt-in list before it runs.
                    /// </summary>
                    public string Name;
                    public string Enabled;
                    public string DelFiles;
                    public string InfoTopicID;
                    public string Reboot;
                }
            }
        }

        public class History
        {
            public string Feature;
        }

        public class Categories
        {
            public ArrayList CategoriesList;
            public Critical CriticalSection;

            public class Category
            {
                public string Name;
                public ArrayList Maps;
            }

            public class Critical
            {
                public ArrayList Maps;
            }
        }
    }

    /// <summary>LEARN section.</summary>
    public class Learn
    {
        public string MoreInfo;
        public Resources ResourcesSection;

        public class Resources
        {
            public Resource[] ResourceList;

            public class Resource
            {
                public string Name;
            }
        }
    }
}
