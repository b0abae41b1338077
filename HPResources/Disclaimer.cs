/*
 * Pairs a disclaimer name with its Version; the constructor stores both through the property
 * setters, and neither value is checked, so null is kept as given.
 */
using System;

namespace HPResources
{
    class Disclaimer
    {
        private string name;
        private Version version;

        public Disclaimer(string n, Version ver)
        {
            this.Name = n;
            this.Version = ver;
        }

        public string Name
        {
            set { name = value; }
            get { return this.name; }
        }

        public Version Version
        {
            set { version = value; }
            get { return this.version; }
        }

    }
}
