using System;

namespace HPResources
{
    /// <summary>
    /// Class that represents a H1S resource.
    /// </summary>
    class Resource
    {
        private string name,hpsfimage,redirectURL,css;
        private bool isHomepage = false;
        private bool isEscalationPage = false;
        private bool isScript = false;
        private Version version;

        /// <summary>
        /// Constructor that sets the name and version of the resource.
        /// </summary>
        /// <param name="n">Resource name.</param>
        /// <param name="ver">Resource version.</param>
        public Resource(string n, Version ver)
        {
            this.Name = n;
            this.Version = ver;
        }

        /// <summary>
        /// Get/Set method for the resource name.
        /// </summary>
        public string Name
        {
            set { name = value; }
            get { return this.name; }
        }

        /// <summary>
        /// Get/Set method for the resource version.
        /// </summary>
        public Version Version
        {
            set { version = value; }
            get { return this.version; }
        }

        /// <summary>
        /// Get/Set method for the GARRIRAImage attribute.
        /// </summary>
        public string GARRIRAImage
        {
            set { hpsfimage = value; }
            get { return this.hpsfimage; }
        }

        /// <summary>
        /// Get/Set method for the RedirectURL attribute.
        /// </summary>
        public string RedirectURL
        {
            set { redirectURL = value; }
            get { return this.redirectURL; }
        }

        /// <summary>
        /// Get/Set method for the CSS attribute.
        /// </summary>
        public string CSS
        {
            set { css = value; }
            get { return this.css; }
        }

        /// <summary>
        /// Get/Set method for IsHomepage attribute.
        /// </summary>
        public bool IsHomepage
        {
            set { isHomepage = value; }
            get { return this.isHomepage; }
        }

        /// <summary>
        /// Get/Set method for the IsEscalationPage attriubte.
        /// </summary>
        public bool IsEscalationPage
        {
            set { isEscalationPage = value; }
            get { return this.isEscalationPage; }
        }

        /// <summary>
        /// Get/Set method for the IsScript attribute.
        /// </summary>
        public bool IsScript
        {
            set { isScript = value; }
            get { return this.isScript; }
        }

        
    }
}
