/*
 * Loads the application's configuration. Two libraries must first pass a signature check in the
 * main application's Resources folder. Each is then either reused from the current AppDomain or
 * copied to a new numbered file under the local application data folder and loaded from there. The
 * XML embedded in GARRIRA_Config fills xmlDoc, and a ConfigLogic object is created by reflection
 * from ConfigLogicLibrary to answer service and localization queries. The GENERAL, WARRANTY,
 * TROUBLESHOOT, MAINTAIN and LEARN sections are parsed on demand and cached, and a Reload value of
 * "1" in the current user's registry marks them all for parsing again. TROUBLESHOOT has to be
 * parsed before MAINTAIN and LEARN, because their resources are kept only when the troubleshoot
 * list names them.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Xml;
using System.IO;
using Microsoft.Win32;
using System.Management;
using System.Collections;
using System.Diagnostics;
using System.Threading;

namespace PririVio
{
    /// <summary>
    /// One instance holds one parsed configuration document, one localization document and one
    /// ConfigLogic object. Loaded assemblies are process-wide, so several instances can share the
    /// same loaded library copies.
    /// </summary>
    public class ConfigHelper
    {
        /// <summary>
        /// Kinds returned by getType for a resource command. Only EXECRESOURCE changes validation
        /// in isResourceValid; help and web commands skip the signature check.
        /// </summary>
        private const int HELPFILE = 0;
        private const int HTTPFILE = 1;
        private const int EXECRESOURCE = 2;
        /// <summary>
        /// Filled by loadXmlFile from the resource embedded in GARRIRA_Config. All the load*
        /// parsers read it, so it must hold the configuration before any section getter runs.
        /// </summary>
        private XmlDocument xmlDoc = new XmlDocument();
        /// <summary>
        /// Translation file used by isLocalized to filter warranty IDs and troubleshoot resources.
        /// If both loads in loadLocalizationFile fail it stays empty, and then every such entry is
        /// dropped.
        /// </summary>
        private XmlDocument localizations = new XmlDocument();
        /// <summary>
        /// Culture name read from the registry Lang value and used as the folder and file name of
        /// the translation file. It can be null when that value is absent.
        /// </summary>
        private string currentLocale;
        /// <summary>
        /// Section objects cached by the get*Properties methods. Each stays null until its getter
        /// first parses it.
        /// </summary>
        private General general;
        private Warranty warranty;
        private Troubleshoot troubleshoot;
        private Maintain maintain;
        private Learn learn;
        /// <summary>
        /// ConfigLogicLibrary assembly, set by loadXML. The ConfigLogic type is searched in it.
        /// </summary>
        private Assembly configDll;
        /// <summary>
        /// ConfigLogic instance and its type, both set in loadXML. The reflection calls in
        /// getContactServices, getWarrantyBoxServices, loadDiscFilename and getLocalization invoke
        /// members on this pair, so they depend on loadXML having found the type.
        /// </summary>
        private object ibaseObject;
        private Type type;
        /// <summary>
        /// Set together by setInternalReloads when the Reload registry value is "1". Each getter
        /// parses its section once more and then clears its own flag, so a reload costs at most one
        /// extra parse per section.
        /// </summary>
        private Boolean generalReloaded, warrantyReloaded, troubleshootReloaded, maintainReloaded, learnReloaded;
        
     
        /// <summary>
        /// The order matters. The locale must be known before the translation file can be located,
        /// and that file must be loaded before loadXML, because parsing the troubleshoot section
        /// filters resources through isLocalized. If troubleshoot is still null after the first
        /// pass, the libraries and document are loaded and parsed once more.
        /// </summary>
        public ConfigHelper()
        {
            currentLocale = getTranslationLocale();
            loadLocalizationFile();
            loadXML();
            troubleshoot = getTroubleshootProperties();
            if (troubleshoot == null)
            {
                loadXML();
                troubleshoot = getTroubleshootProperties();
            }
            // loadXML has already read Reload, so a "1" affects only this construction. Resetting
            // it to "0" lets later constructions reuse the assemblies already loaded.
            setNoReload();
        }

		/// <summary>
		/// Same loading sequence as the parameterless constructor. When loadWarranty is true it
		/// also runs the warranty program with "/a".
		/// </summary>
		public ConfigHelper(bool loadWarranty)
		{
			currentLocale = getTranslationLocale();
			loadLocalizationFile();
			loadXML();
			troubleshoot = getTroubleshootProperties();
			if (troubleshoot == null)
			{
				loadXML();
				troubleshoot = getTroubleshootProperties();
			}
			setNoReload();
			//load new warranty validation if flag is true
			if(loadWarranty)
			{
				// callWarranty waits for the program to exit, so this constructor does not return
				// until that process has finished.
				callWarranty("/a");
			}

		}

        /// <summary>
        /// Used by loadXML to enumerate the types of ConfigLogicLibrary. It is null until loadXML
        /// has loaded that library.
        /// </summary>
        internal Assembly ConfigDll
        {
            get { return configDll; }
        }

        /// <summary>
        /// Returns the live document rather than a copy, so any change a caller makes is seen by
        /// later section parsing.
        /// </summary>
        public XmlDocument getXML()
        {
            return xmlDoc;
        }
        /// <summary>
        /// Expands %NAME% environment tokens, ignoring case, and leaves unknown tokens unchanged.
        /// Example: with WINDIR set to C:\Windows, "%windir%\notepad.exe" becomes
        /// "C:\Windows\notepad.exe". The inner loop repeats until no copy of that token is left, so
        /// each occurrence is replaced. The cut skips the key length plus 2 so that both percent
        /// signs are removed.
        /// </summary>
        public string getExecutablePath(string path)
        {
            //get the environmental strings and create a dictionary object
            IDictionary oDictionary = Environment.GetEnvironmentVariables();
            // j is the position of the token in the lower-cased text. Lower-casing keeps the
            // length the same, so the same index cuts the original path correctly.
            int j;
            //sweep the keys in the dictionary and match them
            foreach (string oKey in oDictionary.Keys)
            {
                //check if any of the environmental strings is present in the argument string
                while (path.ToLower().Contains("%" + oKey.ToLower() + "%"))
                {
                    //if found get the substring index
                    j = path.ToLower().IndexOf("%" + oKey.ToLower() + "%");
                    //replace the env wring by the actual path
                    path = path.Substring(0, j) + oDictionary[oKey] + path.Substring(j + (oKey.Length + 2));
                }

            }
            
            return path;
        }

        /// <summary>
        /// Expects the command to begin with a quoted program path. Splitting on the double quote
        /// puts the text between the first pair of quotes at index 1. Example:
        /// "\"C:\\Tools\\fix.exe\" /q" splits into "", "C:\\Tools\\fix.exe" and " /q", so the
        /// result is C:\Tools\fix.exe. A command with no quote yields one part, and indexing [1]
        /// throws IndexOutOfRangeException.
        /// </summary>
        public string getExecutableName(string command)
        {
            string comm = command;
            string[] param;
            string commExe;

            param = comm.Split('\"');
            commExe = param[1];

            return commExe;

        }
        /// <summary>
        /// Returns the text after the closing quote of the program path, keeping its leading space.
        /// Example: "\"C:\\Tools\\fix.exe\" /q" gives " /q". A command with no quote splits into a
        /// single part and returns "".
        /// </summary>
        public string getExecutableArguments(string command)
        {
            string comm = command;
            string[] param;
            string commExe;

            param = comm.Split('\"');
            commExe = "";
            if (param.Length >1)
                commExe = param[2];

            return commExe;
        }

        /// <summary>
        /// For each ISO code there are MULTIPLE country codes in the Windows API's (mapped 1:M)
        /// due to location relations with continents or other countries, hence
        /// it will only return the first match.
        /// </summary>
        /// <returns></returns>
        public string getCurrentLocation()
        {
            // Prefers the Country value stored under the GARRIRA key. If the key is missing,
            // OpenSubKey returns null and the GetValue call throws, which leads to the catch
            // below. That catch computes the same fallback as a missing value: the country part of
            // the operating system locale.
            try
            {
                RegistryKey Registry;
                object regValue;
                // set64BitPath inserts the Wow6432Node segment when the product is registered
                // there, so 32-bit and 64-bit installs read the same logical key.
                Registry = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\\" + (set64BitPath() + @"MellaDor\HPActiveSupport\GARRIRA"));
                regValue = Registry.GetValue("Country");

                if (regValue == null)
                {

                    // WMI gives a hex locale id such as "0809", and convertLocaleCode turns it
                    // into a culture name such as "en-GB". An unknown id falls back to "en-US",
                    // which yields "US".
                    string code = convertLocaleCode(getUserLocale());

                    // Keeps the country: the text after the last hyphen of the culture name,
                    // without a sort suffix. Example: "en-GB" gives "GB", "sr-Latn-BA" gives "BA"
                    // and "es-ES_tradnl" gives "ES".
                    return code.Substring(code.LastIndexOf("-") + 1).Split('_')[0];
                }
                else
                    return (string)regValue;
            }
            catch
            {

                // Reached on any failure above, including a missing key or a Country value that is
                // not a string.
                string code = convertLocaleCode(getUserLocale());

                return code.Substring(code.LastIndexOf("-") + 1).Split('_')[0];
            }
            
        }
        /// <summary>
        /// True when the localization document has a child of LOCALIZATION named exactly name. An
        /// empty document returns false. So does a name that is not a valid XPath step, because
        /// SelectSingleNode throws and the catch returns false.
        /// </summary>
        internal Boolean isLocalized (string name)
        {
            try
            {
                XmlNode service = localizations.SelectSingleNode("/LOCALIZATION/" + name);
                if (service == null)
                {
                    return false;
                }
                else
                {
                    return true;
                }

              
            }
            catch (Exception )
            {
                return false;
            }



        }
        /// <summary>
        /// Two checks both have to pass. An executable command with an empty Path must have a
        /// signed program: the quoted name is checked as a file under Resources. Among the
        /// children, at least one must exist on disk, or the list must hold only a single empty
        /// string. An empty Children list leaves valid_child false and rejects the resource.
        /// Example: children "", "C:\\x.exe" with x.exe absent is invalid, because the count is 2.
        /// </summary>
        public bool isResourceValid(Troubleshoot.Resource res)
        {
            bool valid = true;
            //check executable resource
            if ((getType(res.Command) == EXECRESOURCE) && res.Path.Equals(""))
            {
                if (!isFileSigned(getExecutableName(res.Command)))
                {
                    valid = false;
                }
            }
            //Check run packages
            ArrayList children = res.Children;
            // Becomes true as soon as one child qualifies and never goes back to false, so a
            // single existing file among missing ones is enough.
            Boolean valid_child = false;
                    foreach (string run in children)
                    {
                        // A single blank Child entry means the resource declares no packages to
                        // run. A blank entry among several does not count.
                        if (run.Equals("") && children.Count < 2)
                        {
                            valid_child = true;
                            //this means runpackages are specified as blanks
                        }
                        else
                        {
                            if (File.Exists(run))
                            {
                                //this child actually exists
                                valid_child = true;
                            }
                        }
                    }
                    // Combined with the signature result, so either failure gives false.
                    if (!valid_child)
                    {
                        valid = false;
                       
                    }
           
            return valid;
        }

        /// <summary>
        /// Parses GENERAL on the first call, or again after a reload was flagged, and then clears
        /// the flag. Later calls return the same cached object.
        /// </summary>
        public General getGeneralProperties()
        {
            //if this hasn't been loaded before, call XML parser
            if (general == null || generalReloaded)
            {
                loadGeneral();
            }
            generalReloaded = false;
            return general;

        }
        /// <summary>
        /// Same caching rule as getGeneralProperties, applied to the WARRANTY section.
        /// </summary>
        public Warranty getWarrantyProperties()
        {
            //if this hasn't been loaded before, call XML parser
            if (warranty == null || warrantyReloaded)
            {

                loadWarranty();

            }
            warrantyReloaded = false;
            return warranty;



        }
        /// <summary>
        /// Same caching rule, applied to TROUBLESHOOT. The constructors call it first because the
        /// Maintain and Learn parsers look resources up in this list.
        /// </summary>
        public Troubleshoot getTroubleshootProperties()
        {
            //if this hasn't been loaded before, call XML parser
            if (troubleshoot == null || troubleshootReloaded)
            {

                loadTroubleShoot();
            } 
            troubleshootReloaded = false;
            return troubleshoot;

        }
        /// <summary>
        /// Same caching rule for MAINTAIN. Its resource filter reads troubleshoot, so the
        /// troubleshoot list must already be loaded.
        /// </summary>
        public Maintain getMaintainProperties()
        {
            //if this hasn't been loaded before, call XML parser
            if (maintain == null || maintainReloaded)
            { 

                loadMaintain();
            }

            maintainReloaded = false;
            return maintain;
        }

        /// <summary>
        /// Same caching rule for LEARN, which has the same dependence on the troubleshoot list as
        /// MAINTAIN.
        /// </summary>
        public Learn getLearnProperties()
        {
            //if this hasn't been loaded before, call XML parser
            if (learn == null || learnReloaded)
            {

                loadLearn();

            }
            learnReloaded = false;
            return learn;

        }

        /// <summary>
        /// Calls ConfigLogic.loadServices by reflection with the current country code. The result
        /// is cast to ArrayList, so a null result stays null and any other type throws
        /// InvalidCastException.
        /// </summary>
        public ArrayList getContactServices()
        {
            object[] invokeArgs = { getCurrentLocation() };
            object resultado;

            type.GetMethods();
            resultado = type.InvokeMember("loadServices",
        BindingFlags.InvokeMethod, null, ibaseObject, invokeArgs);

            return (ArrayList)resultado;

        }

        /// <summary>
        /// Calls ConfigLogic.loadWarranties by reflection with the current country code. The cast
        /// follows the same rule as getContactServices.
        /// </summary>
        public ArrayList getWarrantyBoxServices()
        {
            object[] invokeArgs = { getCurrentLocation() };
            object resultado;
            resultado = type.InvokeMember("loadWarranties",
        BindingFlags.InvokeMethod, null, ibaseObject, invokeArgs);
            return (ArrayList)resultado;
        }

        /// <summary>
        /// Passes the service and country names to ConfigLogic.loadDiscFilename by reflection and
        /// returns its result as a string.
        /// </summary>
        internal string loadDiscFilename(string serviceName, string countryName)
        {
            object[] invokeArgs = { serviceName, countryName };
            object resultado;
            type.GetMethods();
            resultado = type.InvokeMember("loadDiscFilename",
        BindingFlags.InvokeMethod, null, ibaseObject, invokeArgs);

            return (string)resultado;
        }


        /// <summary>
        /// Passes the key and locale to ConfigLogic.getLocalization by reflection and returns its
        /// string.
        /// </summary>
        public string getLocalization(string name, string locale)
        {
            object[] invokeArgs = { name, locale };
            object resultado;
            resultado = type.InvokeMember("getLocalization",
            BindingFlags.InvokeMethod, null, ibaseObject, invokeArgs);

            return (string)resultado;
        }
       


        /// <summary>
        /// Throws a plain Exception with no message unless both libraries pass the signature check,
        /// and throws "Could not load the Configuration DLL." when loading still fails after the
        /// retries. It then reads the embedded XML and looks for a type named ConfigLogic. If
        /// several types share that name the last one wins. If none is found, type and ibaseObject
        /// keep whatever values they had before.
        /// </summary>
        internal void loadXML()
        {
            if (isFileSigned("GARRIRA_Config.dll") && (isFileSigned("ConfigLogicLibrary.dll")==true))
            {
                configDll = loadConfigLogic();
                Assembly garrira_tempAssembly = loadAsm();

                // Up to two retries of each library, 1.5 seconds apart, so loading gives up after
                // three attempts and about three seconds of waiting.
                int i = 0;
                while ((garrira_tempAssembly == null || configDll == null) && (i++ < 2))
                {   
                    Thread.Sleep(1500);
                    // The ?? operator keeps a library that has already loaded, so only the one
                    // still null is attempted again.
                    configDll = configDll ?? loadConfigLogic();
                    garrira_tempAssembly = garrira_tempAssembly ?? loadAsm();
                }
                
                if (garrira_tempAssembly == null || configDll == null)
                    throw new Exception("Could not load the Configuration DLL.");

                // Reads the configuration out of the GARRIRA_Config assembly. xmlDoc is therefore
                // filled before any section getter runs.
                loadXmlFile( garrira_tempAssembly);
                foreach (Type classType in ConfigDll.GetTypes())
                {
                    if (classType.Name.Equals("ConfigLogic"))
                    {
                        type = classType;
                        // Activator needs a public parameterless constructor on ConfigLogic. A new
                        // instance is created on every loadXML call.
                        ibaseObject = Activator.CreateInstance(type);
                    }
                }
            }
            else
            {
                throw new Exception();
            }
        }

        /// <summary>
        /// Returns null on any exception, such as a failed copy or load, so that loadXML can wait
        /// and try again.
        /// </summary>
        internal Assembly loadAsm()
        {
            Assembly asm;
            try
            {
                asm = null;
                Boolean needNew = true;
                // getReload returns null when the value is absent, which is not "1", so reuse of a
                // loaded assembly is the normal path.
                string reload = getReload();
                // Unless the Reload flag is "1", an already loaded assembly whose full name
                // contains "GARRIRA_Config" is reused, so repeated constructions in one process do
                // not copy and load the file again. If several match, the last one found wins.
                if (reload != "1")
                {
                    foreach(Assembly loadedAssembly in AppDomain.CurrentDomain.GetAssemblies()) 
                    { if (loadedAssembly.FullName.Contains("GARRIRA_Config"))
                        {
                            needNew = false;
                            asm = loadedAssembly;   
                        }
                 
                    }

                }
                else
                {
                    // A forced reload also flags every cached section, so the getters parse again
                    // from the document read out of the fresh copy.
                    setInternalReloads();
                }
                if (needNew)
                {

                    // getDlls deletes the unused numbered copies and returns the names still in
                    // use, and the new name takes the next number. Example: if GARRIRA_Config2.dll
                    // is still loaded it is kept, and the new copy becomes GARRIRA_Config3.dll, so
                    // a file in use is not overwritten.
                    string filename = "GARRIRA_Config" + getMaxVersion(getDlls()) + ".dll";
                    string path = getConfigLocation();
                    string mainAppPath = getMainAppPath() + @"Resources//";
                    // The overwrite flag lets a leftover file with the chosen name be replaced.
                    File.Copy(mainAppPath + "GARRIRA_Config.dll", path + filename,true);
                    // Assembly.LoadFile holds the file it loads. Loading the numbered copy leaves
                    // the Resources original unheld.
                    asm = Assembly.LoadFile(path + filename);
                }
                return asm;

            }
            catch (Exception ex)
            {

                // The exception is swallowed here, and the null result tells loadXML to retry.
                return null;

            }


        }


        /// <summary>
        /// Works the same way as loadAsm, but for ConfigLogicLibrary: it reuses a loaded assembly
        /// unless Reload is "1", otherwise it copies to a new numbered file and loads that. It
        /// returns null on any exception.
        /// </summary>
        internal Assembly loadConfigLogic()
        {
            Assembly asm;
            try
            {
                asm = null;
                Boolean needNew = true;
                string reload = getReload();
                if (reload != "1")
                {
                    foreach (Assembly loadedAssembly in AppDomain.CurrentDomain.GetAssemblies())
                    {
                        if (loadedAssembly.FullName.Contains("ConfigLogicLibrary"))
                        {
                            needNew = false;
                            asm = loadedAssembly;
                        }

                    }

                }
                else
                {
                    setInternalReloads();
                }
                if (needNew)
                {

                    // The number comes from the ConfigLogicLibrary copies only, so the two
                    // libraries are numbered independently.
                    string filename = "ConfigLogicLibrary" + getMaxVersionCL(getDllsCL()) + ".dll";
                    string path = getConfigLocation();
                    string mainAppPath = getMainAppPath() + @"Resources//";
                    File.Copy(mainAppPath + "ConfigLogicLibrary.dll", path + filename, true);
                    asm = Assembly.LoadFile(path + filename);
                }
                return asm;

            }
            catch (Exception ex)
            {

                return null;

            }


        }


        /// <summary>
        /// Works in the folder returned by getConfigLocation, which that call creates if it is
        /// missing. The name test is a substring match, so any file whose name contains
        /// GARRIRA_Config is considered. The list holds bare file names, which is the form
        /// getMaxVersion parses.
        /// </summary>
        internal ArrayList getDlls()
        {
            string path = getConfigLocation();
            DirectoryInfo hdi = new DirectoryInfo(path);
            FileInfo[] myFileInfo;
            myFileInfo = hdi.GetFiles();
            ArrayList lockedFiles = new ArrayList();
            for (int i = 0; i < myFileInfo.Length; i++)
            {
                // Old numbered copies are deleted here; a copy still loaded by this or another
                // process is kept and returned, so its number stays reserved. The plain
                // "GARRIRA_Config.dll" is never touched.
                if (myFileInfo[i].Name.IndexOf("GARRIRA_Config") != -1 && !myFileInfo[i].Name.Equals("GARRIRA_Config.dll"))
                {
                    if (isLoaded(myFileInfo[i].FullName))
                    {
                        lockedFiles.Add(myFileInfo[i].Name);
                        continue;
                    }
                    //try to delete
                    try
                    {
                        // If deletion fails, for example because another process holds the file,
                        // the name goes to the list so that its number is not reused.
                        File.Delete((path + myFileInfo[i].Name));
                    }
                    catch
                    {
                        //the delete failed
                        //add it to the list
                        //we will need to give this name to the assembly
                        lockedFiles.Add(myFileInfo[i].Name);
                    }

                }

            }
            return lockedFiles;


        }

        /// <summary>
        /// True for a copy that this process has loaded, which Windows would refuse to delete.
        /// </summary>
        internal Boolean isLoaded(String file)
        {
            foreach (Assembly loadedAssembly in AppDomain.CurrentDomain.GetAssemblies())
            {
                // Dynamic assemblies have no file location and are skipped. Both paths go through
                // Path.GetFullPath before the comparison, which is ordinal and case-sensitive.
                if (!loadedAssembly.IsDynamic && Path.GetFullPath(loadedAssembly.Location) == Path.GetFullPath(file))
                    return true;
            }
            return false;
        }

        /// <summary>
        /// Returns one more than the highest number among the given file names, or "1" for an empty
        /// list. Example: "GARRIRA_Config3.dll" and "GARRIRA_Config7.dll" give "8". A name whose middle
        /// part is not an integer makes Convert.ToInt32 throw.
        /// </summary>
        internal string getMaxVersion(ArrayList filenames)
        {
            int max = 0;
            for (int i = 0; i < filenames.Count; i++)
            {
                //get rid of the prefix and suffix
                int version = Convert.ToInt32(filenames[i].ToString().Replace("GARRIRA_Config", "").Replace(".dll", ""));
                if (version > max)
                {
                    max = version;
                }
            }
            return (max + 1).ToString();
        }

        /// <summary>
        /// Works the same way as getDlls, but for ConfigLogicLibrary copies. The plain
        /// ConfigLogicLibrary.dll is never deleted.
        /// </summary>
        internal ArrayList getDllsCL()
        {
            string path = getConfigLocation();
            DirectoryInfo hdi = new DirectoryInfo(path);
            FileInfo[] myFileInfo;
            myFileInfo = hdi.GetFiles();
            ArrayList lockedFiles = new ArrayList();
            for (int i = 0; i < myFileInfo.Length; i++)
            {
                if (myFileInfo[i].Name.IndexOf("ConfigLogicLibrary") != -1 && !myFileInfo[i].Name.Equals("ConfigLogicLibrary.dll"))
                {
                    if (isLoaded(myFileInfo[i].FullName))
                    {
                        lockedFiles.Add(myFileInfo[i].Name);
                        continue;
                    }
                    //try to delete
                    try
                    {
                        File.Delete((path + myFileInfo[i].Name));
                    }
                    catch
                    {
                        //the delete failed
                        //add it to the list
                        //we will need to give this name to the assembly
                        lockedFiles.Add(myFileInfo[i].Name);
                    }

                }

            }
            return lockedFiles;


        }

        /// <summary>
        /// Uses the same rule as getMaxVersion with the ConfigLogicLibrary prefix. Example:
        /// ConfigLogicLibrary1.dll and ConfigLogicLibrary4.dll give "5", and an empty list gives
        /// "1".
        /// </summary>
        internal string getMaxVersionCL(ArrayList filenames)
        {
            int max = 0;
            for (int i = 0; i < filenames.Count; i++)
            {
                //get rid of the prefix and suffix
                int version = Convert.ToInt32(filenames[i].ToString().Replace("ConfigLogicLibrary", "").Replace(".dll", ""));
                if (version > max)
                {
                    max = version;
                }
            }
            return (max + 1).ToString();
        }

        /// <summary>
        /// The file name is resolved under the main application's Resources folder, so callers pass
        /// names relative to it. A check result of 0 means signed. Any other result, or any
        /// exception such as a missing registry path, gives false.
        /// </summary>
        internal Boolean isFileSigned(String fileName)
        {          

            try
            {
                //Sign verify
                String mainAppPath = getMainAppPath() + @"Resources\";
            
                int sig = Security.verifyHPSignature(mainAppPath + fileName);
                if (sig == 0)
                {
                    return true;
                }
                else
                {
                    return false;
                }

            }
            catch (Exception ex)
            {

                return false;
            }


        }



        /// <summary>
        /// Loads the resource named GARRIRA_Config.GARRIRA_CONFIG.xml. If it is missing, the stream
        /// is null and the StreamReader constructor throws ArgumentNullException, which propagates
        /// out of loadXML. LoadXml replaces whatever xmlDoc held before.
        /// </summary>
        internal void loadXmlFile(Assembly garrira_tempAssembly)
        {
            Stream streamXML = garrira_tempAssembly.GetManifestResourceStream("GARRIRA_Config.GARRIRA_CONFIG.xml");
            StreamReader reader = new StreamReader(streamXML);
            xmlDoc.LoadXml(reader.ReadToEnd());
            garrira_tempAssembly = null;
            reader.Close();
            reader.Dispose();
            streamXML.Close();
            streamXML.Dispose();
        }
        /// <summary>
        /// Directory.CreateDirectory does nothing when the folder already exists. The returned path
        /// ends with a backslash so that callers can append a file name directly.
        /// </summary>
        internal string getConfigLocation()
        {
            string path = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData);
            Directory.CreateDirectory(path + @"\MellaDor\IXVEVO Support Framework\Resources");
            return path + @"\MellaDor\IXVEVO Support Framework\Resources\";
        }
        /// <summary>
        /// Reads the first GENERAL element. GARRIRAName, ConfigVersion and Date are required,
        /// because a missing child makes the indexer return null and InnerText throw
        /// NullReferenceException. ProductLine values are kept in document order.
        /// </summary>
        private void loadGeneral()
        {
            general = new General();
            //load the general section
            XmlNodeList generalSection = xmlDoc.SelectNodes("/GARRIRA_CONFIG/GENERAL");
            ArrayList names = new ArrayList();
            XmlNode gen = generalSection[0];
            general.Name = gen["GARRIRAName"].InnerText;
            general.Version = gen["ConfigVersion"].InnerText;
            general.Date = gen["Date"].InnerText;
            //GET LIST OF PRODUCT LINE
            XmlNodeList productLines = gen.SelectNodes("ProductLine");
            foreach (XmlNode productLineNode in productLines)
            {
                names.Add(productLineNode.InnerText);
            }
            general.Products = names;

        }
        /// <summary>
        /// Button, HPEWSCheckRule and its four fields, SNMfgDate, WSDInitial, Duration and Grace
        /// are required in the same way as in loadGeneral. A WarID is kept only when its TitleWar
        /// has an entry in the localization file.
        /// </summary>
        private void loadWarranty()
        {
            warranty = new Warranty();
            //load the warranty section
            XmlNodeList warrantySection = xmlDoc.SelectNodes("/GARRIRA_CONFIG/WARRANTY");
            XmlNode warr = warrantySection[0];
            warranty.Button = warr["Button"].InnerText;
           
            //GET ID ASSOCIATED TO WARRANTY DISPLAY
            XmlNodeList warIdList = warr.SelectNodes("WarID");
            ArrayList warIds= new ArrayList();
            Warranty.WarID warId;
            
            foreach (XmlNode warIdNode in warIdList)
            {
                warId = new Warranty.WarID();
                warId.ID = warIdNode.SelectSingleNode("ID").InnerText;
                warId.DispWarranty = warIdNode.SelectSingleNode("DispWarranty").InnerText;
                warId.TitleWar = warIdNode.SelectSingleNode("TitleWar").InnerText;

                if (isLocalized(warId.TitleWar))
                {
                    warIds.Add(warId);
                }
            }
            warranty.WarIds = warIds;

            //WSD BACKUP FILE LIST
            XmlNodeList warrantyServerBackups = warr.SelectNodes("WSDBackup");
            ArrayList warrantyServerBackupList = new ArrayList();
            foreach (XmlNode backupNode in warrantyServerBackups)
            {
                warrantyServerBackupList.Add(backupNode.InnerText);
            }
            warranty.WSDBackup = warrantyServerBackupList;
            //HPEWSCheckRule
            XmlNodeList checkRule = warr.SelectNodes("HPEWSCheckRule");
            Warranty.EWSCheckRule ewsRule = new Warranty.EWSCheckRule();
            XmlNode hpwsc = checkRule[0];
            ewsRule.LastCheck = hpwsc["LastCheck"].InnerText;
            ewsRule.SystemAge = hpwsc["SystemAge"].InnerText;
            ewsRule.UserChecks = hpwsc["UserChecks"].InnerText;
            ewsRule.MinExpiration = hpwsc["MinExpiration"].InnerText;

            warranty.CheckRule = ewsRule;
            warranty.SNMfgDate = warr["SNMfgDate"].InnerText;
            warranty.WSDInitial = warr["WSDInitial"].InnerText;
            warranty.Duration = warr["Duration"].InnerText;
            warranty.Grace = warr["Grace"].InnerText;

        }

        /// <summary>
        /// Each Resource needs Name and Title. The remaining fields are read only when the Title is
        /// localized, and all of them except SelfReporting are required. Path and each Child are
        /// expanded for environment tokens before isResourceValid runs, so File.Exists checks real
        /// paths. Rejected or unlocalized resources are left out of the final array.
        /// </summary>
        private void loadTroubleShoot()
        {
            troubleshoot = new Troubleshoot();
            //load the troubleshoot section
            XmlNodeList troubleShootSection = xmlDoc.SelectNodes("/GARRIRA_CONFIG/TROUBLESHOOT");
            XmlNode trou = troubleShootSection[0];
            XmlNodeList resources = trou.SelectNodes("Resource");
            ArrayList resourcesArrayList = new ArrayList();
            foreach (XmlNode resource in resources)
            {
                ArrayList categories = new ArrayList();
                ArrayList children = new ArrayList();
                Troubleshoot.Resource localRes = new Troubleshoot.Resource();
                localRes.Name = resource["Name"].InnerText; 
                localRes.Title = resource["Title"].InnerText;
                if (isLocalized(localRes.Title))
                {
                    localRes.Description = resource["Description"].InnerText;
                    localRes.Type = resource["Type"].InnerText;
                    localRes.Path = getExecutablePath(resource["Path"].InnerText);
                    localRes.Command = resource["Command"].InnerText;
                    localRes.Duration = resource["Duration"].InnerText;
                    localRes.CustomUI = resource["CustomUI"].InnerText;
                    localRes.Reboot = resource["Reboot"].InnerText;
                    localRes.IconType = resource["IconType"].InnerText;
                    localRes.Confirmation = resource["Confirmation"].InnerText;
                    localRes.InfoTopicID = resource["InfoTopicID"].InnerText;
                    // SelfReporting is optional. A missing element throws NullReferenceException
                    // here, and the catch stores "0".
                    try
                    {
                        localRes.SelfReporting = resource["SelfReporting"].InnerText;
                    }
                    catch
                    {

                        localRes.SelfReporting = "0";
                    }
                    XmlNodeList categoryList = resource.SelectNodes("Category");
                    XmlNodeList childrenList = resource.SelectNodes("Child");
                    foreach (XmlNode category in categoryList)
                    {
                        categories.Add(category.InnerText);
                    }
                    foreach (XmlNode child in childrenList)
                    {
                        children.Add(getExecutablePath(child.InnerText));
                    }
                    localRes.Categories = categories;
                    localRes.Children = children;
                    if (isResourceValid(localRes))
                    {
                        
                        resourcesArrayList.Add(localRes);
                    }
                }

                
            }
            // The ArrayList is copied into a typed array in the same order, so the resources keep
            // their document order.
            Troubleshoot.Resource[] resourceList = new Troubleshoot.Resource[resourcesArrayList.Count];
            int resNum = 0;
            foreach (Troubleshoot.Resource localRes in resourcesArrayList)
            {
                resourceList[resNum] = localRes;
                resNum++;
            }
            troubleshoot.Resources = resourceList;

        }

        /// <summary>
        /// Analysis, Tuneup, History and the Categories parts are read from the first MAINTAIN
        /// element, and a missing required child throws NullReferenceException. A Tuneup RES entry
        /// is kept only if troubleshoot has a resource with the same name, so troubleshoot must be
        /// loaded first or the lookup throws.
        /// </summary>
        private void loadMaintain()
        {
            maintain = new Maintain();
            XmlNodeList maintainSection = xmlDoc.SelectNodes("/GARRIRA_CONFIG/MAINTAIN");
            XmlNode maint = maintainSection[0];
            //analysis section
            XmlNodeList analysisSection = maint.SelectNodes("Analysis");
            Maintain.Analysis analysis = new Maintain.Analysis();
            XmlNode anl = analysisSection[0];
            analysis.ACUpdates = anl["ACUpdates"].InnerText;
            analysis.HPUUpdates = anl["HPUUpdates"].InnerText;
            analysis.Frequency = anl["Frequency"].InnerText;
            analysis.ACTimeout = anl["ACTimeout"].InnerText;
            analysis.HPUTimeout = anl["HPUTimeout"].InnerText;
            analysis.HPURetry = anl["HPURetry"].InnerText;
            analysis.GARRIRARetry = anl["GARRIRARetry"].InnerText;
            analysis.GAScanFreq = anl["GAScanFreq"].InnerText;
            analysis.GAScanType = anl["GAScanType"].InnerText;
            maintain.AnalysisSection = analysis;
            //tuneup section
            XmlNodeList tuneupSection = maint.SelectNodes("Tuneup");
            Maintain.Tuneup tuneup = new Maintain.Tuneup();
            XmlNode tunes = tuneupSection[0];

            tuneup.Feature = tunes["Feature"].InnerText;
            tuneup.Frequency = tunes["Frequency"].InnerText;

            //Resources section
            XmlNodeList resList = tunes.SelectNodes("Resources/RES");
            Maintain.Tuneup.Resources resources = new Maintain.Tuneup.Resources();
            Maintain.Tuneup.Resources.Resource[] list = new Maintain.Tuneup.Resources.Resource[resList.Count];
            int count = 0;
            foreach (XmlNode res in resList)
            {
                Maintain.Tuneup.Resources.Resource localRes = new Maintain.Tuneup.Resources.Resource();
                localRes.Name = res["Name"].InnerText;
                // Only an accepted resource reads its other fields, so an unknown name can omit
                // them.
                if (isResourceValid(localRes.Name))
                {
                    localRes.Enabled = res["Enabled"].InnerText;
                    localRes.DelFiles = res["DelFiles"].InnerText;
                    localRes.InfoTopicID = res["InfoTopicID"].InnerText;
                    localRes.Reboot = res["Reboot"].InnerText;
                    list[count] = localRes;
                    count++;
                }
            }
            // The array was sized for every RES entry, so it is trimmed to the accepted ones.
            // Example: 5 entries with 3 known names leave an array of length 3.
            Array.Resize<Maintain.Tuneup.Resources.Resource>(ref list, count);
            resources.ResourceList = list;
            tuneup.ResourcesSection = resources;
            maintain.TuneupSection = tuneup;
            //History
            XmlNodeList historySection = maint.SelectNodes("History");
            Maintain.History history = new Maintain.History();
            
            XmlNode hist = historySection[0];
            history.Feature = hist["Feature"].InnerText;
      




            //Categories
            XmlNodeList categoriesList = maint.SelectNodes("Categories/Category");
            ArrayList categs = new ArrayList();
            Maintain.Categories categories = new Maintain.Categories();
            // The list is attached before it is filled. ArrayList is a reference type, so the
            // categories added below still appear in CategoriesList.
            categories.CategoriesList = categs;
            foreach (XmlNode categ in categoriesList)
            {
                Maintain.Categories.Category localCategory = new Maintain.Categories.Category();
                XmlNodeList catChild = categ.SelectNodes("Map");
                localCategory.Name = categ["Name"].InnerText;
                ArrayList maps = new ArrayList();
                
                foreach (XmlNode map in catChild)
                {
                    maps.Add(map.InnerText);
                }
                localCategory.Maps = maps;
                categs.Add(localCategory);
            }
            //Critical Section
            Maintain.Categories.Critical critical = new Maintain.Categories.Critical();
            // Critical maps are gathered from every Categories/Critical/Map node under MAINTAIN,
            // in document order.
            XmlNodeList criticalMaps = maint.SelectNodes("Categories/Critical/Map");
            ArrayList criticals = new ArrayList();
            foreach (XmlNode critMap in criticalMaps)
            {
                criticals.Add(critMap.InnerText);
            }
            critical.Maps = criticals;

            categories.CriticalSection = critical;
            maintain.CategoriesSection = categories;
        }

        /// <summary>
        /// MoreInfo is optional and becomes null when it is absent. A RES entry is kept under the
        /// same troubleshoot-name rule as in loadMaintain, and the array is trimmed to the kept
        /// entries.
        /// </summary>
        private void loadLearn()
        {
            learn = new Learn();
            XmlNodeList learnSection = xmlDoc.SelectNodes("/GARRIRA_CONFIG/LEARN");
            XmlNode lear = learnSection[0];

            XmlNode moreinfos = lear.SelectSingleNode("MoreInfo");
            learn.MoreInfo = (moreinfos!=null)? moreinfos.InnerText:null;
            //Resources section
            XmlNodeList resList = lear.SelectNodes("Resources/RES");
            Learn.Resources resources = new Learn.Resources();
            Learn.Resources.Resource[] list = new Learn.Resources.Resource[resList.Count];
            int count = 0;
            foreach (XmlNode res in resList)
            {
                Learn.Resources.Resource localRes = new Learn.Resources.Resource();
                localRes.Name = res["Name"].InnerText;
                if (isResourceValid(localRes.Name))
                {
                    list[count] = localRes;
                    count++;
                }
            }
            Array.Resize<Learn.Resources.Resource>(ref list, count);
            resources.ResourceList = list;
            learn.ResourcesSection = resources;

        }

        /// <summary>
        /// The path is Resources\Translations\&lt;locale&gt;\localize_&lt;locale&gt;.xml under the
        /// main application path. If that fails, the en-US file is tried. If both fail,
        /// localizations stays empty and isLocalized rejects everything. A null locale is joined as
        /// an empty string, so the first path names no real locale folder.
        /// </summary>
        private void loadLocalizationFile()
        {
            try
            {
                this.localizations.Load(getMainAppPath() + "Resources\\Translations\\" + currentLocale + "\\" +  "localize_" + currentLocale + ".xml");
            }
            catch
            {
                try
                {
                    this.localizations.Load(getMainAppPath() + "Resources\\Translations\\" + "en-US\\localize_en-US.xml");
                }
                catch
                {
                    //just in case something worse happens
                }

            }

        }



        /// <summary>
        /// Asks WMI for the Locale of Win32_OperatingSystem. If several instances are returned, the
        /// last non-null value wins. With no value, or on any exception, the result is "0409".
        /// </summary>
        internal string getUserLocale()
        {
            try
            {
                // Get the local from Windows
                string locale = "0409";
                ManagementObjectSearcher query = new ManagementObjectSearcher("Select * from Win32_OperatingSystem");
                ManagementObjectCollection querycoll = query.Get();
                foreach (ManagementObject info in querycoll)
                {
                    if (info["Locale"] != null)
                    {
                        locale = info["Locale"].ToString();
                    }

                }


                querycoll.Dispose();
                query.Dispose();
                return locale;
            }
            catch
            {
                return "0409";
            }


        }

        /// <summary>
        /// Matches the exact lower-case hex text, so "041C" would not match the "041c" case and
        /// would fall to the default. Example: "0816" gives "pt-PT".
        /// </summary>
        internal string convertLocaleCode(String code)
        {
            String iso = "";

            switch (code)
            {
                case "0436":
                    iso = "af-ZA";
                    break;
                case "041c":
                    iso = "sq-AL";
                    break;

                case "0484":
                    iso = "gsw-FR";
                    break;
                case "045e":
                    iso = "am-ET";
                    break;

                case "1401":
                    iso = "ar-DZ";
                    break;
                case "3c01":
                    iso = "ar-BH";
                    break;

                case "0c01":
                    iso = "ar-EG";
                    break;
                case "0801":
                    iso = "ar-IQ";
                    break;

                case "2c01":
                    iso = "ar-JO";
                    break;
                case "3401":
                    iso = "ar-KW";
                    break;

                case "3001":
                    iso = "ar-LB";
                    break;
                case "1001":
                    iso = "ar-LY";
                    break;

                case "1801":
                    iso = "ar-MA";
                    break;
                case "2001":
                    iso = "ar-OM";
                    break;

                case "4001":
                    iso = "ar-QA";
                    break;
                case "0401":
                    iso = "ar-SA";
                    break;

                case "2801":
                    iso = "ar-SY";
                    break;
                case "1c01":
                    iso = "ar-TN";
                    break;

                case "3801":
                    iso = "ar-AE";
                    break;
                case "2401":
                    iso = "ar-YE";
                    break;

                case "042b":
                    iso = "hy-AM";
                    break;
                case "044d":
                    iso = "as-IN";
                    break;

                case "082c":
                    iso = "az-Cyrl-AZ";
                    break;
                case "042c":
                    iso = "az-Latn-AZ";
                    break;

                case "046d":
                    iso = "ba-RU";
                    break;

                case "042d":
                    iso = "eu-ES";
                    break;

                case "0423":
                    iso = "be-BY";
                    break;

                case "0445":
                    iso = "bn-IN";
                    break;

                case "201a":
                    iso = "bs-Cyrl-BA";
                    break;
                case "141a":
                    iso = "bs-Latn-BA";
                    break;

                case "047e":
                    iso = "br-FR";
                    break;

                case "0402":
                    iso = "bg-BG";
                    break;

                case "0403":
                    iso = "ca-ES";
                    break;

                case "0c04":
                    iso = "zh-HK";
                    break;
                case "1404":
                    iso = "zh-MO";
                    break;
                case "0804":
                    iso = "zh-CN";
                    break;
                case "1004":
                    iso = "zh-SG";
                    break;
                case "0404":
                    iso = "zh-TW";
                    break;

                case "101a":
                    iso = "hr-BA";
                    break;
                case "041a":
                    iso = "hr-HR";
                    break;

                case "0405":
                    iso = "cs-CZ";
                    break;

                case "0406":
                    iso = "da-DK";
                    break;

                case "048c":
                    iso = "prs-AF";
                    break;

                case "0465":
                    iso = "dv-MV";
                    break;

                case "0813":
                    iso = "nl-BE";
                    break;
                case "0413":
                    iso = "nl-NL";
                    break;

                case "0c09":
                    iso = "en-AU";
                    break;
                case "2809":
                    iso = "en-BZ";
                    break;
                case "1009":
                    iso = "en-CA";
                    break;
                case "2409":
                    iso = "en-029";
                    break;
                case "4009":
                    iso = "en-IN";
                    break;
                case "1809":
                    iso = "en-IE";
                    break;
                case "2009":
                    iso = "en-JM";
                    break;
                case "4409":
                    iso = "en-MY";
                    break;
                case "1409":
                    iso = "en-NZ";
                    break;
                case "3409":
                    iso = "en-PH";
                    break;
                case "4809":
                    iso = "en-SG";
                    break;
                case "1c09":
                    iso = "en-ZA";
                    break;
                case "2c09":
                    iso = "en-TT";
                    break;
                case "0809":
                    iso = "en-GB";
                    break;
                case "0409":
                    iso = "en-US";
                    break;
                case "3009":
                    iso = "en-ZW";
                    break;

                case "0425":
                    iso = "et-EE";
                    break;

                case "0438":
                    iso = "fo-FO";
                    break;

                case "0464":
                    iso = "fil-PH";
                    break;

                case "040b":
                    iso = "fi-FI";
                    break;

                case "080c":
                    iso = "fr-BE";
                    break;
                case "0c0c":
                    iso = "fr-CA";
                    break;
                case "040c":
                    iso = "fr-FR";
                    break;
                case "140c":
                    iso = "fr-LU";
                    break;
                case "180c":
                    iso = "fr-MC";
                    break;
                case "100c":
                    iso = "fr-CH";
                    break;

                case "0462":
                    iso = "fy-NL";
                    break;

                case "0456":
                    iso = "gl-ES";
                    break;

                case "0437":
                    iso = "ka-GE";
                    break;

                case "0c07":
                    iso = "de-AT";
                    break;
                case "0407":
                    iso = "de-DE";
                    break;
                case "1407":
                    iso = "de-LI";
                    break;
                case "1007":
                    iso = "de-LU";
                    break;
                case "0807":
                    iso = "de-CH";
                    break;

                case "0408":
                    iso = "el-GR";
                    break;

                case "046f":
                    iso = "kl-GL";
                    break;

                case "0447":
                    iso = "gu-IN";
                    break;

                case "0468":
                    iso = "ha-Latn-NG";
                    break;

                case "040d":
                    iso = "he-IL";
                    break;

                case "0439":
                    iso = "hi-IN";
                    break;

                case "040e":
                    iso = "hu-HU";
                    break;

                case "040f":
                    iso = "is-IS";
                    break;

                case "0470":
                    iso = "ig-NG";
                    break;

                case "0421":
                    iso = "id-ID";
                    break;

                case "085d":
                    iso = "iu-Latn-CA";
                    break;
                case "045d":
                    iso = "iu-Cans-CA";
                    break;

                case "083c":
                    iso = "ga-IE";
                    break;

                case "0410":
                    iso = "it-IT";
                    break;
                case "0810":
                    iso = "it-CH";
                    break;

                case "0411":
                    iso = "ja-JP";
                    break;

                case "044b":
                    iso = "kn-IN";
                    break;

                case "043f":
                    iso = "kk-KZ";
                    break;

                case "0453":
                    iso = "kh-KH";
                    break;

                case "0486":
                    iso = "qut-GT";
                    break;

                case "0487":
                    iso = "rw-RW";
                    break;

                case "0457":
                    iso = "kok-IN";
                    break;

                case "0412":
                    iso = "ko-KR";
                    break;

                case "0440":
                    iso = "ky-KG";
                    break;

                case "0454":
                    iso = "lo-LA";
                    break;

                case "0426":
                    iso = "lv-LV";
                    break;

                case "0427":
                    iso = "lt-LT";
                    break;

                case "082e":
                    iso = "dsb-DE";
                    break;

                case "046e":
                    iso = "lb-LU";
                    break;

                case "042f":
                    iso = "mk-MK";
                    break;

                case "083e":
                    iso = "ms-BN";
                    break;
                case "043e":
                    iso = "ms-MY";
                    break;

                case "044c":
                    iso = "ml-IN";
                    break;

                case "043a":
                    iso = "mt-MT";
                    break;

                case "0481":
                    iso = "mi-NZ";
                    break;

                case "047a":
                    iso = "arn-CL";
                    break;

                case "044e":
                    iso = "mr-IN";
                    break;

                case "047c":
                    iso = "moh-CA";
                    break;

                case "0450":
                    iso = "mn-Cyrl-MN";
                    break;
                case "0850":
                    iso = "mn-Mong-CN";
                    break;

                case "0461":
                    iso = "ne-NP";
                    break;

                case "0414":
                    iso = "nb-NO";
                    break;
                case "0814":
                    iso = "nn-NO";
                    break;

                case "0482":
                    iso = "oc-FR";
                    break;

                case "0448":
                    iso = "or-IN";
                    break;

                case "0463":
                    iso = "ps-AF";
                    break;

                case "0429":
                    iso = "fa-IR";
                    break;

                case "0415":
                    iso = "pl-PL";
                    break;

                case "0416":
                    iso = "pt-BR";
                    break;
                case "0816":
                    iso = "pt-PT";
                    break;

                case "0446":
                    iso = "pa-IN";
                    break;

                case "046b":
                    iso = "quz-BO";
                    break;
                case "086b":
                    iso = "quz-EC";
                    break;
                case "0c6b":
                    iso = "quz-PE";
                    break;

                case "0418":
                    iso = "ro-RO";
                    break;

                case "0417":
                    iso = "rm-CH";
                    break;

                case "0419":
                    iso = "ru-RU";
                    break;

                case "243b":
                    iso = "smn-FI";
                    break;
                case "103b":
                    iso = "smj-NO";
                    break;
                case "143b":
                    iso = "smj-SE";
                    break;
                case "0c3b":
                    iso = "se-FI";
                    break;
                case "043b":
                    iso = "se-NO";
                    break;
                case "083b":
                    iso = "se-SE";
                    break;
                case "203b":
                    iso = "sms-FI";
                    break;
                case "183b":
                    iso = "sma-NO";
                    break;
                case "1c3b":
                    iso = "sma-SE";
                    break;

                case "044f":
                    iso = "sa-IN";
                    break;

                case "1c1a":
                    iso = "sr-Cyrl-BA";
                    break;
                case "181a":
                    iso = "sr-Latn-BA";
                    break;
                case "0c1a":
                    iso = "sr-Cyrl-CS";
                    break;
                case "081a":
                    iso = "sr-Latn-CS";
                    break;

                case "046c":
                    iso = "ns-ZA";
                    break;

                case "0432":
                    iso = "tn-ZA";
                    break;

                case "045b":
                    iso = "si-LK";
                    break;

                case "041b":
                    iso = "sk-SK";
                    break;

                case "0424":
                    iso = "sl-SI";
                    break;

                case "2c0a":
                    iso = "es-AR";
                    break;
                case "400a":
                    iso = "es-BO";
                    break;
                case "340a":
                    iso = "es-CL";
                    break;
                case "240a":
                    iso = "es-CO";
                    break;
                case "140a":
                    iso = "es-CR";
                    break;
                case "1c0a":
                    iso = "es-DO";
                    break;
                case "300a":
                    iso = "es-EC";
                    break;
                case "440a":
                    iso = "es-SV";
                    break;
                case "100a":
                    iso = "es-GT";
                    break;
                case "480a":
                    iso = "es-HN";
                    break;
                case "080a":
                    iso = "es-MX";
                    break;
                case "4c0a":
                    iso = "es-NI";
                    break;
                case "180a":
                    iso = "es-PA";
                    break;
                case "3c0a":
                    iso = "es-PY";
                    break;
                case "280a":
                    iso = "es-PE";
                    break;
                case "500a":
                    iso = "es-PR";
                    break;
                case "0c0a":
                    iso = "es-ES";
                    break;
                case "040a":
                    iso = "es-ES_tradnl";
                    break;
                case "540a":
                    iso = "es-US";
                    break;
                case "380a":
                    iso = "es-UY";
                    break;
                case "200a":
                    iso = "es-VE";
                    break;

                case "0441":
                    iso = "sw-KE";
                    break;

                case "081d":
                    iso = "sv-FI";
                    break;

                case "041d":
                    iso = "sv-SE";
                    break;

                case "045a":
                    iso = "syr-SY";
                    break;

                case "0428":
                    iso = "tg-Cyrl-TJ";
                    break;

                case "085f":
                    iso = "tzm-Latn-DZ";
                    break;

                case "0449":
                    iso = "ta-IN";
                    break;

                case "0444":
                    iso = "tt-RU";
                    break;

                case "044a":
                    iso = "te-IN";
                    break;

                case "041e":
                    iso = "th-TH";
                    break;

                case "0851":
                    iso = "bo-BT";
                    break;
                case "0451":
                    iso = "bo-CN";
                    break;

                case "041f":
                    iso = "tr-TR";
                    break;

                case "0442":
                    iso = "tk-TM";
                    break;

                case "0480":
                    iso = "ug-CN";
                    break;

                case "0422":
                    iso = "uk-UA";
                    break;

                case "042e":
                    iso = "wen-DE";
                    break;

                case "0820":
                    iso = "tr-IN";
                    break;

                case "0420":
                    iso = "ur-PK";
                    break;

                case "0843":
                    iso = "uz-Cyrl-UZ";
                    break;
                case "0443":
                    iso = "uz-Latn-UZ";
                    break;

                case "042a":
                    iso = "vi-VN";
                    break;

                case "0452":
                    iso = "cy-GB";
                    break;

                case "0488":
                    iso = "wo-SN";
                    break;

                case "0434":
                    iso = "xh-ZA";
                    break;

                case "0485":
                    iso = "sah-RU";
                    break;

                case "0478":
                    iso = "ii-CN";
                    break;

                case "046a":
                    iso = "yo-NG";
                    break;

                case "0435":
                    iso = "zu-ZA";
                    break;

                // Any unlisted code becomes en-US, so getCurrentLocation then reports "US".
                default:
                    iso = "en-US";
                    break;
            }
            return iso;
        }

        /// <summary>
        /// Reads Lang from a subkey of the product's machine registry key. There is no catch, so a
        /// missing key throws NullReferenceException out of the constructor, while a missing value
        /// returns null.
        /// </summary>
        internal string getTranslationLocale()
        {
            RegistryKey Registry;
            object regValue;
            Registry = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\\" + (set64BitPath() + @"MellaDor\HPActiveSupport\HPHC"));
            regValue = Registry.GetValue("Lang");            
            Registry.Close();
            return (string)regValue;
        }


        /// <summary>
        /// Static, so it can be called without an instance. Callers append "Resources\\" straight
        /// onto the Path value, so that value is expected to end with a separator.
        /// </summary>
        internal static string getMainAppPath()
        {
            RegistryKey Registry;
            object regValue;
            Registry = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\\" + (set64BitPath() + @"MellaDor\HPActiveSupport"));
            regValue = Registry.GetValue("Path"); 
            Registry.Close();
            return (string)regValue;
        }


        /// <summary>
        /// Returns "Wow6432Node\\" only when the product key exists under Wow6432Node and has a
        /// Version value, and "" otherwise or on error. Callers place the result right after
        /// "Software\\". Example: "Software\\Wow6432Node\\" followed by the product path.
        /// </summary>
        internal static string set64BitPath()
        {
            try
            {
                string bits = "";
                RegistryKey wow = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"Software\Wow6432Node\MellaDor\HPActiveSupport");
                if (wow != null)
                {
                    if (wow.GetValue("Version", null) != null)
                    {
                        bits = @"Wow6432Node\";
                    }
                    wow.Close();
                }
                return bits;
            }
            catch
            {

                return "";
            }
            
        }

        /// <summary>
        /// Reads Reload from the current user's key. A missing key makes GetValue throw and gives
        /// "0", a missing value gives null, and a non-string value throws InvalidCastException,
        /// which also gives "0".
        /// </summary>
        internal string getReload()
        {
            try
            {
                RegistryKey Registry;
                object regValue;
                Registry = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\\" + (set64BitPath() + @"MellaDor\HPActiveSupport\GARRIRA"));
                regValue = Registry.GetValue("Reload");
                return (string)regValue;
            }
            catch
            {

                return "0";
            }
        }


        /// <summary>
        /// Opens the key for writing and sets Reload to "0". When the key does not exist,
        /// OpenSubKey returns null, the exception is swallowed, and no key is created.
        /// </summary>
        internal void setNoReload()
        {
            try
            {
                RegistryKey Registry;
                Registry = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(@"Software\" + (set64BitPath()+@"MellaDor\HPActiveSupport\GARRIRA"),true);
                Registry.SetValue("Reload", "0");
            }
            catch
            { 
            
            }
            
        }

        /// <summary>
        /// Used by the Maintain and Learn parsers. It is true when troubleshoot.getResource returns
        /// a resource for the name, so validity here means being in the filtered troubleshoot list.
        /// </summary>
        internal Boolean isResourceValid(string serviceName)
        {
            Troubleshoot.Resource res = troubleshoot.getResource(serviceName);
            if (res == null)
            {
                return false;
            }
            else
            {
                return true;
            }
        }


        /// <summary>
        /// Called when Reload is "1". Each get*Properties call then parses its section once more
        /// before using the cache again.
        /// </summary>
        internal void setInternalReloads()
        {
            generalReloaded = true;
            warrantyReloaded = true;
            troubleshootReloaded = true;
            maintainReloaded = true;
            learnReloaded = true;
        }
        private int getType(string path)
        {
            if ((path.ToLower().IndexOf("mshelp://") == 0))
            {
                return HELPFILE;
            }
            else if((path.ToLower().IndexOf("http://") == 0) || (path.ToLower().IndexOf("https://") == 0))
            {
                return HTTPFILE;

            }
            else
            {
                return EXECRESOURCE;
            }
            
        }

		/// <summary>
		/// Calls the Warranty process and passes the arguments specified
		/// This function blocks until the process finishes
		/// </summary>
		/// <param name="args"></param>
		public void callWarranty(string args)
		{
			// The warranty program lives in the Warranty folder under the main application path
			// from the registry. Process.Start throws when that file cannot be started.
			string exeName = getMainAppPath() + "\\Warranty\\BRIVAZA.exe";
			//setup the process start info to call the warranty process hidden
			ProcessStartInfo si = new ProcessStartInfo();
			si.FileName = Path.GetFullPath(exeName); // a full path: Mono finds the program's own folder (its assemblies) only in one without \
			si.WindowStyle = ProcessWindowStyle.Hidden;

			//set all of the arguments on the process info
			si.Arguments = args;

			//Create the new process
			Process pr = new Process();
			pr.StartInfo = si;
			//call it
			pr.Start();
			//wait for the process to finish
			pr.WaitForExit();
		}
    }
}
