/*
 * Uninstalls a support-tool suite from a Windows machine. removeASL is the only internal entry
 * point; it reads the install folders from registry keys under the vendor key. It then deletes
 * data, help and tool files and shortcuts, unregisters a service, runs silent MSI uninstalls, and
 * removes the folders, a Run-key value and a scheduled task. The registry lookups call
 * set64BitPath to choose between the native and Wow6432Node views. Helpers that touch the
 * registry, files, WMI or processes catch their own exceptions and report failure through a return
 * value or a sentinel string, so one failed step never stops the later ones.
 */
using System;
using System.Windows.Forms;
using System.Management;       
using System.Diagnostics;
using System.Text;
using System.Xml;
using System.Threading; //uninstall
using System.Globalization;
using Microsoft.Win32;
using System.IO; //read,write file

namespace InstallHPSA
{
	class csRemASL
	{
		/// <summary>
		/// Runs the whole removal in a fixed order: file cleanup, shortcuts, service, MSI products,
		/// the app folder sweep, folder deletion, then the Run value and the scheduled task. Return
		/// values of the helpers are ignored, so every step is attempted whatever happened before
		/// it.
		/// </summary>
		internal static void removeASL()
		{
			
			// These folder paths are captured before any product is uninstalled, so the folder
			// deletions at the end do not depend on lookups made after the uninstalls.
			string sIS_unzip = getSIPath();
			string sIS_unzipBC = getBCPath();
			string sIS_unzipHPDOM = getHPDOMPath();

			string strAppPath = getappPath();

			// Paths are joined by plain concatenation, so the registry Path values are expected to
			// end in a backslash; with the "---" sentinel this becomes "---guid", which
			// deleteFiles simply fails on.
			deleteFiles(strAppPath+"guid","*.xml");


            // The chassis check only picks which help-file name pattern is removed from each
            // language folder under the Windows OEM help directory.
            if (isDesktopProduct())
            {                    
                for (int i = 0; i < getLanguageArray().Length; i++)
                {                        
                    deleteFiles("c:\\windows\\help\\oem\\" + getLanguageArray()[i] + "\\","hp.npc.prj*.H1S");
                }
            }
            else
            {
                for (int i = 0; i < getLanguageArray().Length; i++)
                {
                    // For "de-DE" this removes files matching "*Solutions_de-DE.H1S" from
                    // "c:\windows\help\oem\de-DE\".
                    deleteFiles("c:\\windows\\help\\oem\\" + getLanguageArray()[i] + "\\","*Solutions_"+getLanguageArray()[i]+".H1S");

                }
                
            }
             


			deleteFiles(getSIPath(),"*.xml");
			deleteFiles(getLogPath(),"*.xml");
			deleteFiles(getHPDOMPath(),"*res.xml");
			deleteFiles(getHPDOMPath(),"diagpercent.xml");

            deleteFiles(getappPath() + "ActiveCheck\\resources", "guid.zip");
            deleteFiles(getappPath() + "ActiveCheck\\resources\\en-us", "hcsolutions.zip");

			deleteFiles(getappPath()+"tools","unzip.exe");

			deleteFiles(getappPath()+"ActiveCheck","runAssetAgent.wsf");
			deleteFiles(getappPath()+"HPAsset","SIAssetExt.exe");

			deleteShortCuts();

			// The service is stopped and unregistered before the products are uninstalled and
			// before the final sweep of the app folder that holds its executable.
			remService(strAppPath);
            // The second product code is tried only when the first uninstall returns a nonzero
            // exit code, including the 1 that remProduct returns when msiexec cannot be started.
            if (remProduct("{FAB0C302-CB18-4A7A-BA03-C3DC23101A68}") != 0)
            {
                remProduct("{6D3DB611-D5E8-4E4B-8952-0D3F549F9CC6}");
            }
			remProduct("{669D4A35-146B-4314-89F1-1AC3D7B88367}");	//feature guid
			remProduct("{254C37AA-6B72-4300-84F6-98A82419187E}");	//compat guid
			remProduct("{228C6B46-64E2-404E-898A-EF0830603EF4}");	//bc

            // Removes every remaining file directly in the app folder; subfolders are skipped by
            // deleteFiles, and the folder itself is not deleted here.
            deleteFiles(strAppPath, "*.*");
            deleteDirectory(sIS_unzip);
            deleteDirectory(sIS_unzipHPDOM);
            deleteDirectory(sIS_unzipBC);

            deleteRegistryKeys();
            removeWindowsTask();
		}



		/// <summary>
		/// Removes the installer's leftover uninstall-information registry key and its
		/// installation-information folder for one product code. An empty code does nothing, and
		/// any error is swallowed.
		/// </summary>
		private static void remInstallShieldMess(string strProductCode)
		{
			//check for ISUninstaller keys
			try
			{
				if (strProductCode.Length > 0)
				{
					
					

					if(Registry.LocalMachine.OpenSubKey("SOFTWARE\\"+set64BitPath()+"Microsoft\\Windows\\CurrentVersion\\Uninstall\\InstallShield Uninstall Information\\" + strProductCode) != null )
					{
						RegistryKey rk = Registry.LocalMachine.OpenSubKey("SOFTWARE\\"+set64BitPath()+"Microsoft\\Windows\\CurrentVersion\\Uninstall\\InstallShield Uninstall Information",true);
						rk.DeleteSubKey(strProductCode) ;
					}
					
					// The information folder sits under Program Files, or under Program Files
					// (x86) when the vendor key was found in the 32-bit registry view.
					string strISInstallationLog = System.Environment.GetEnvironmentVariable("programfiles");
					if (set64BitPath()!="")
					{
						strISInstallationLog = System.Environment.GetEnvironmentVariable("programfiles(x86)");
					}

					strISInstallationLog = strISInstallationLog + "\\Installshield Installation Information\\" + strProductCode;
				

					if (Directory.Exists(strISInstallationLog))
					{
						Directory.Delete(strISInstallationLog,true);
					}
				}
			}
			catch
			{

			}


		}

		/// <summary>
		/// Uninstalls one MSI product silently and returns msiexec's exit code, with 0 meaning
		/// success; it returns 1 if the process cannot be started.
		/// </summary>
		private static int remProduct(string strProductCode)
		{
			try
			{

				Process p = new Process();
				ProcessStartInfo psInfo = new ProcessStartInfo();
				
				string windir = System.Environment.GetEnvironmentVariable("windir");
				psInfo.FileName = windir + "\\system32\\msiexec.exe";
				
				// /x uninstalls the given product code and /qn runs it with no user interface;
				// WaitForExit makes the call block until msiexec ends.
				psInfo.Arguments = "/x "+strProductCode+ " /qn";
				psInfo.WindowStyle = ProcessWindowStyle.Hidden;
				
				//probably not neccessary
				psInfo.CreateNoWindow = true;
				
				p.StartInfo = psInfo;
				p.Start();
				
				p.WaitForExit();
				
				int iReturn = p.ExitCode;
				return iReturn;
			}
			catch
			{
				return 1;	
			}
		}


		/// <summary>
		/// Starts the uninstaller tool from the tools folder with the "/post" argument and returns
		/// at once without waiting; start failures are ignored.
		/// </summary>
		private static void launchForm(string sPath)
		{
			try
			{

				Process p = new Process();
				ProcessStartInfo psInfo = new ProcessStartInfo();
				psInfo.FileName = sPath + "tools\\UninstallHPActiveSupportLibrary.exe";
				psInfo.Arguments = "/post";

				psInfo.WindowStyle = ProcessWindowStyle.Normal;

				//probably not neccessary
				psInfo.CreateNoWindow = true;
				
				p.StartInfo = psInfo;
				p.Start();

			}
			catch
			{

			}

		}


		/// <summary>
		/// Deletes the named scheduled task and returns the exit code of schtasks, or 1 if it
		/// cannot be started.
		/// </summary>
		private static int removeWindowsTask()
		{
			try
			{

				Process p = new Process();
				ProcessStartInfo psInfo = new ProcessStartInfo();
				var windir = System.Environment.GetEnvironmentVariable("windir");
				psInfo.FileName = windir + "\\system32\\schtasks.exe";
				// /F forces the deletion without asking for confirmation, which a hidden process
				// could not answer.
				psInfo.Arguments = "/Delete /TN \"IXVEVO Health Check\" /F";
				psInfo.WindowStyle = ProcessWindowStyle.Hidden;

				//probably not neccessary
				psInfo.CreateNoWindow = true;
				
				p.StartInfo = psInfo;
				p.Start();

				
				p.WaitForExit();
				
				int iReturn = p.ExitCode;
				return iReturn;
			}
			catch
			{
				return 1;
			}
		}


		/// <summary>
		/// Stops the service with net.exe and waits for it to finish, then unregisters the service
		/// executable with installutil /u. Only installutil's exit code is returned; the result of
		/// the stop is not checked.
		/// </summary>
		private static int remService(string strPath)
		{
			try
			{

                //Stop the service...
                Process p1 = new Process();
                ProcessStartInfo psInfo1 = new ProcessStartInfo();
                psInfo1.FileName = Environment.GetFolderPath(Environment.SpecialFolder.System) + "\\net.exe";
                psInfo1.Arguments = "stop \"IXVEVO Support Assistant Service\"";

                psInfo1.WindowStyle = ProcessWindowStyle.Hidden;

                //probably not neccessary
                psInfo1.CreateNoWindow = true;

                p1.StartInfo = psInfo1;
                p1.Start();

                p1.WaitForExit();
				




				var windir = System.Environment.GetEnvironmentVariable("windir");
				// installutil is taken from the .NET Framework 2.0 folder under the Windows
				// directory.
				var installutil 	= windir + "\\Microsoft.NET\\Framework\\v2.0.50727";


			

				Process p2 = new Process();
				ProcessStartInfo psInfo2 = new ProcessStartInfo();	
				psInfo2.FileName = installutil + "\\installutil.exe";
				psInfo2.Arguments = "/u \"" + strPath + "hphc_service.exe\"";

				psInfo2.WindowStyle = ProcessWindowStyle.Hidden;

				//probably not neccessary
				psInfo2.CreateNoWindow = true;
				
				p2.StartInfo = psInfo2;
				p2.Start();

				p2.WaitForExit();
				
				int iReturn = p2.ExitCode;
				return iReturn;
			}
			catch
			{
				return 1;
			}



		}





		/// <summary>
		/// Deletes the Start Menu shortcuts named in the embedded XML resource. The shortcuts are
		/// read from four sections of the root element: HPBC, HPHC, HPSI and HPHNC. Returns 0 on
		/// success or 1 on any error.
		/// </summary>
		private static int deleteShortCuts()
		{
			int iReturn;
			try
			{	
				XmlDocument xmlDoc = new XmlDocument();
				// Each child of a section holds a shortcut name; for "Foo" the file removed is
				// startUpPath + "Foo.lnk".
				xmlDoc.LoadXml(InstallHPSA.Properties.Resources.ASLInstallLoc.ToString());
				string sLanguage = getAslLanguage();


				// Shortcuts live under the all-users Start Menu Programs folder; when that lookup
				// fails the empty result gives a relative "\\IXVEVO\\" path.
				string startUpPath = getStartUpPath()+"\\IXVEVO\\";
				
				//find all apps that are deployed from ASL
				foreach (System.Xml.XmlNode nodeHPBC in xmlDoc.DocumentElement.SelectSingleNode("HPBC").ChildNodes)
				{
					string product = nodeHPBC.InnerText;
					string appPath = startUpPath+product+".lnk";

					if (File.Exists(appPath))	
					{
						File.Delete(appPath);
					}
				}

				
				//find all apps that are deployed from ASL
				foreach (System.Xml.XmlNode nodeHPHC in xmlDoc.DocumentElement.SelectSingleNode("HPHC").ChildNodes)
				{
					string product = nodeHPHC.InnerText;
					string appPath = startUpPath+product+".lnk";

					if (File.Exists(appPath))	
					{
						File.Delete(appPath);
					}
				}
				
				//find all apps that are deployed from ASL
				foreach (System.Xml.XmlNode nodeHPSI in xmlDoc.DocumentElement.SelectSingleNode("HPSI").ChildNodes)
				{
					string product = nodeHPSI.InnerText;
					string appPath = startUpPath+product+".lnk";

					if (File.Exists(appPath))	
					{
						File.Delete(appPath);
					}
				}
				
				//find all apps that are deployed from ASL
				foreach (System.Xml.XmlNode nodeHPHNC in xmlDoc.DocumentElement.SelectSingleNode("HPHNC").ChildNodes)
				{
					string product = nodeHPHNC.InnerText;
					string appPath = startUpPath+product+".lnk";

					if (File.Exists(appPath))	
					{
						File.Delete(appPath);
					}
				}


				// A missing section makes SelectSingleNode return null and throws before this
				// line, so the later sections are skipped and 1 is returned.
				iReturn = 0;
			}
			catch
			{
				iReturn = 1;
			}

			return iReturn;

		}


		/// <summary>
		/// Recursively deletes a folder if it exists; a missing folder or the "---" sentinel is a
		/// no-op, and errors are swallowed.
		/// </summary>
		private static void deleteDirectory(string strDir)
		{
			try 
			{
				if (Directory.Exists(strDir))
				{
					Directory.Delete(strDir,true);
				}
				
			}
			catch
			{
			}

		}



		/// <summary>
		/// Deletes the files in strPath that match strPattern, but not matching subfolders and not
		/// anything below them. Returns false if the folder is missing, the path is null, or any
		/// delete fails, leaving the rest of the matches in place.
		/// </summary>
		private static bool deleteFiles(string strPath, string strPattern)
		{
			try 
			{		
				DirectoryInfo Dir = new DirectoryInfo(strPath);
				FileSystemInfo[] files = Dir.GetFileSystemInfos(strPattern);

				for (int i = 0; i < files.Length; i++)
				{
					if ((files[i].Attributes & FileAttributes.Directory) != FileAttributes.Directory)
					{
						files[i].Delete();
					}
				}		
				
				
				return true;


			}
			catch
			{
				return false;
			}



		}


		/// <summary>
		/// Removes the scheduler value from the machine Run key, checking the native key first and
		/// the Wow6432Node key only if the value was not found. Returns true once a value is
		/// deleted; if a key is absent, OpenSubKey gives null and the resulting exception makes the
		/// method return false.
		/// </summary>
		private static bool deleteRegistryKeys()
		{
			try
			{

				RegistryKey rk;
				rk = Registry.LocalMachine.OpenSubKey("Software\\Microsoft\\Windows\\CurrentVersion\\Run",true);
				if (rk.GetValue ("IXVEVO Health Check Scheduler",null) != null)
				{
					rk.DeleteValue ("IXVEVO Health Check Scheduler");
					return true;
				}
				else
				{

					rk = Registry.LocalMachine.OpenSubKey("Software\\Wow6432Node\\Microsoft\\Windows\\CurrentVersion\\Run",true);
					if (rk.GetValue ("IXVEVO Health Check Scheduler",null) != null)
					{
						rk.DeleteValue ("IXVEVO Health Check Scheduler");
						return true;
					}

					return false;


				}

			}

			catch
			{
				return false;
			}

		}
		/// <summary>
		/// Reads the all-users Start Menu Programs folder from the Shell Folders key. It returns ""
		/// on error, or null if the value is absent.
		/// </summary>
		private static string  getStartUpPath()
		{
			try
			{
				Microsoft.Win32.RegistryKey rk = Microsoft.Win32.Registry.LocalMachine.OpenSubKey  ("SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\Explorer\\Shell Folders");  
				Object o;

       			o = rk.GetValue("Common Programs");
				

				return (string) o; 
			}
			catch
			{
				return "";
			}
		}
		
		/// <summary>
		/// Writes the builder's text to a log file in the current directory, overwriting any
		/// previous file; errors are ignored.
		/// </summary>
		private static void createLogFile(StringBuilder sb)
		{
			try
			{

				System.IO.StreamWriter sw = null;  
				sw = new System.IO.StreamWriter(Environment.CurrentDirectory + "\\HPASLUninstallLog.txt",false);
				sw.Write(sb.ToString());
				sw.Close();
				sw.Dispose();
				sw = null;  


			}
			catch
			{

			}
		}


		/// <summary>
		/// Reads the app's install folder from the vendor key. It returns "---" if the key is
		/// missing (OpenSubKey gives null and the call throws), or null if the Path value is
		/// absent.
		/// </summary>
		private static string getappPath()
		{
			try
			{
				Microsoft.Win32.RegistryKey rk = Microsoft.Win32.Registry.LocalMachine.OpenSubKey  ("Software\\"+set64BitPath()+"MellaDor\\HPActiveSupport\\HPHC");  
				Object o  = rk.GetValue("Path"); 
				return (string) o;  
			}
			catch
			{
				return "---";
			}
		}

        /// <summary>
        /// Reports whether the app's registry key exists in the view chosen by set64BitPath.
        /// </summary>
        private static bool isAslInstalled()
        {
            //also check for 64 bit, since removeasl triggers for both (if they exist)
            try
            {
                Microsoft.Win32.RegistryKey rk = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\\"+set64BitPath()+"MellaDor\\HPActiveSupport\\HPHC");
                if (rk != null)
                {
                    return true;
                }
                else
                {
                    return false;
                }

            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Returns the Product value under the vendor key, or "" if the value or the key is
        /// missing.
        /// </summary>
        private static string getProductCode()
        {
            try
            {
                Microsoft.Win32.RegistryKey rk = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\\"+set64BitPath()+"MellaDor\\HPActiveSupport");
                Object o = rk.GetValue("Product",null);
                if (o != null)
                {
                    return (string)o;
                }
                else
                {
                    return "";
                }
            }
            catch
            {
                return "";
            }
        }


        private static bool isActiveCheckShared()
		{

			//BC and System
			return (false);


		}

        /// <summary>
        /// Returns "Wow6432Node\" when the vendor key exists in the 32-bit view, otherwise "". For
        /// example "Software\" + prefix + vendor path then opens the redirected key.
        /// </summary>
        private static string set64BitPath()
        {
            try
            {
                string st = "";
                if (Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\\Wow6432Node\\MellaDor\\HPActiveSupport") != null)
                {
                    st = "Wow6432Node\\";
                }
                return st;
            }
            catch
            {
                return "";
            }
        }

 		/// <summary>
 		/// The fixed list of language folders whose help files removeASL deletes, one entry per
 		/// folder.
 		/// </summary>
 		private static string[] getLanguageArray()
		{
			string[] a;
            string[] sArray ={"ar-SA",
							 "pt-br",
    						 "pt-PT",
    						 "cs-CZ",
    						 "da-DK",
    						 "nl-NL",
    						 "en-US",
    						 "fi-FI",
    						 "fr-FR",
    						 "de-DE",
    						 "el-GR",
    						 "he-IL",
    						 "hr-HR",
    						 "hu-HU",
    						 "it-IT",
    						 "ja-JP",
    						 "ko-KR",
    						 "nb-NO",
    						 "pl-PL",
    						 "ru-RU",
    						 "zh-cn",    						 							 							 
    						 "zh-hk",
    						 "zh-TW",
    						 "es-ES",
    						 "sv-SE",
    						 "tr-TR"};
			a = sArray;
			return a;
		}

		/// <summary>
		/// Maps the current UI culture to one of the supported language tags by its first two
		/// letters. For example "ca-ES" gives "es-ES", "nn-NO" gives "nb-NO", and "zh-SG" gives
		/// "zh-CN". Unknown languages, the invariant culture's empty name and any error all give
		/// "en-US".
		/// </summary>
		private static string getAslLanguage()
		{
				
				
			try
			{
				

				CultureInfo ci = Thread.CurrentThread.CurrentUICulture;

				string lcid = ci.Name.ToLower();
				

				if (lcid != "")
				{

					switch(lcid.Substring(0,2))
					{

						case "ar":
							return "ar-SA";
			
						case "ca":
							return "es-ES";
						case "gl":
							return "es-ES";
						case "eu":
							return "es-ES";
							
						case "pt":
							// Only Brazilian Portuguese keeps its own tag; every other Portuguese
							// culture falls to "pt-PT".
							if (lcid == "pt-br")
							{
								return "pt-BR";
							}
							else
							{
								return "pt-PT";
							}
						case "cs":
							return "cs-CZ";

						case "da":
							return "da-DK";

						case "nl":
							return "nl-NL";

						case "en":
							return "en-US";

						case "fi":
							return "fi-FI";

						case "fr":
							return "fr-FR";

						case "de":
							return "de-DE";

						case "el":
							return "el-GR";

						case "he":
							return "he-IL";

						case "hu":
							return "hu-HU";

						case "it":
							return "it-IT";

						case "ja":
							return "ja-JP";

						case "ko":
							return "ko-KR";

						case "nb":
							return "nb-NO";

						case "no":
							return "nb-NO";
						
						case "nn":
							return "nb-NO";
							

						case "pl":
							return "pl-PL";

						case "ru":
							return "ru-RU";
							
						case "zh":
							if (lcid == "zh-cn")
							{
								return "zh-CN";
								
							}
							else
							{
								
								if (lcid == "zh-hk")
								{
									return "zh-HK";
								}
								else
								{
									if (lcid== "zh-tw")
									{
										return "zh-TW";
									}
									else
									{
										return "zh-CN";
									}
								}
							}
							
						case "es":
							return "es-ES";

						case "sv":
							return "sv-SE";
							
						case "tr":
							return "tr-TR";

						default:
							return "en-US";

					}


				}
				else
				{
					return "en-US";
				}

			}
			catch
			{
				return "en-US";
			}
		}




		/// <summary>
		/// Same lookup pattern as getappPath, for the log folder: "---" if the key is missing, null
		/// if the value is absent.
		/// </summary>
		private static string  getLogPath()
		{
			try
			{
				Microsoft.Win32.RegistryKey rk = Microsoft.Win32.Registry.LocalMachine.OpenSubKey  ("Software\\"+set64BitPath()+"MellaDor\\HPActiveSupport\\LOGS");  
				Object o  = rk.GetValue("Path"); 
				return (string) o;  
			}
			catch
			{
				return "---";
			}
		}
		/// <summary>
		/// Same lookup pattern for the diagnostics folder whose result and percent XML files
		/// removeASL deletes.
		/// </summary>
		private static string  getHPDOMPath()
		{
			try
			{
				Microsoft.Win32.RegistryKey rk = Microsoft.Win32.Registry.LocalMachine.OpenSubKey  ("Software\\"+set64BitPath()+"MellaDor\\HPActiveSupport\\HPDOM");  
				Object o  = rk.GetValue("Path"); 

				string hp = (string)o;
				return (hp); 
			}
			catch
			{
				return "---";
			}
		}


        /// <summary>
        /// check if it is a desktop platform or not
        /// </summary>
        /// <returns>if desktop product return true else return false</returns>
        private static bool isDesktopProduct()
        {
            // A WMI failure, or an enclosure with an empty ChassisTypes array, ends in the catch
            // and counts as not desktop.
            try
            {
                // Starts at 0, so a query that returns no enclosures leaves 0, which the switch
                // treats as desktop.
                short chassis = 0;
                ObjectQuery objQword = new ObjectQuery("Select ChassisTypes from Win32_SystemEnclosure");
                ManagementObjectSearcher objSearcher = new ManagementObjectSearcher(objQword);
                ManagementObjectCollection objCol = objSearcher.Get();
                foreach (ManagementObject objMangnmt in objCol)
                {
                    short[] intChassisType = (short[])(objMangnmt.Properties["ChassisTypes"].Value);
                    // Only the first chassis type is used, and with several enclosures the last
                    // one read wins.
                    chassis = intChassisType[0];
                }
                objSearcher.Dispose();
                objCol.Dispose();
                // Chassis values 0, 3, 4, 6 and 7 count as desktop; any other value returns false.
                switch (chassis)
                {
                    case 0:
                    case 3:
                    case 4:
                    case 6:
                    case 7:
                        return true;
                    default:
                        return false;


                }
            }
            catch
            {
                return false;
            }

        }



		/// <summary>
		/// Same lookup pattern for the folder deleted as sIS_unzip, which removeASL also clears of
		/// XML files.
		/// </summary>
		private static string  getSIPath()
		{
			try
			{
				Microsoft.Win32.RegistryKey rk = Microsoft.Win32.Registry.LocalMachine.OpenSubKey  ("Software\\"+set64BitPath()+"MellaDor\\HPActiveSupport\\HPSI");  
				Object o  = rk.GetValue("Path"); 
				return (string) o;  
			}
			catch
			{
				return "---";
			}
		}
		/// <summary>
		/// Same lookup pattern for the folder deleted as sIS_unzipBC; it returns "---" if the key
		/// is missing.
		/// </summary>
		private static string  getBCPath()
		{
			try
			{
				Microsoft.Win32.RegistryKey rk = Microsoft.Win32.Registry.LocalMachine.OpenSubKey  ("Software\\"+set64BitPath()+"MellaDor\\HPActiveSupport\\HPBC");  
				Object o  = rk.GetValue("Path"); 
				return (string) o;  
			}
			catch
			{
				return "---";
			}
		}
	
	
	}
}
