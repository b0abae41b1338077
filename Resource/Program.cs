/*
 * Runs as a command-line installer step that sets or clears feature flags and ends the process
 * with exit code 0 or 1603. Main reads the debug and logging switches through CommonFunctions. It
 * enters uninstall mode when any argument equals "/uninstall" ignoring case, and install mode
 * otherwise. Install mode picks one of the two thermal flag installers from HPThermalDetection's
 * results, then installs the accessories flag when that page resource is available. Uninstall mode
 * calls all three uninstallers without any checks. Every step's integer result is added to one
 * return code, and messages collect in the static DebugLog, which is written to a file only when
 * logging is on.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Linq;
using Resource.Properties;




namespace Resource
{
    internal static class Program
    {
        /// <summary>
        /// Set from the debug switch. When true, it forces the first thermal flag install and the
        /// accessories install even when detection says no.
        /// </summary>
        static bool boolDebug = false;
        static bool boolLog = false;
        /// <summary>
        /// Log folder under the ProgramData directory. Main creates it on every run, whether or not
        /// logging is enabled.
        /// </summary>
        static string strInstallLogFilePath = System.Environment.GetEnvironmentVariable("ProgramData") + @"\MellaDor\HP Support Framework\Logs\Error\";
        /// <summary>
        /// Replaced on each logged run, since File.WriteAllLines overwrites any existing content.
        /// </summary>
        static string strInstallLogFile = strInstallLogFilePath + "ResourceEXELog.txt";
        static CommonFunctions cf = new CommonFunctions();
        /// <summary>
        /// Shared log list. Helpers that receive it hand it back in their result arrays, and Main
        /// reassigns it from there before adding more lines.
        /// </summary>
        static List<String> DebugLog = new List<String>() { };
        static string[] strInstallLog;

        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        static void Main(String[] args)
        {
            try
            {
                bool boolUninstallFlag = false;
                int intReturnCode = 0;
                DateTime dt = System.DateTime.Now;
                DebugLog.Add("Resource.exe started: " + dt.ToString());
                if (!System.IO.Directory.Exists(strInstallLogFilePath))
                    System.IO.Directory.CreateDirectory(strInstallLogFilePath);

                // DetectDebug returns a string, and only a case-insensitive "true" turns debug
                // mode on.
                if (cf.DetectDebug().ToLower() == "true")
                {
                    boolDebug = true;
                    DebugLog.Add("Debug Registry detected.  boolDebug = 'true'");
                }

                if (cf.DetectLogging().ToLower() == "true")
                    boolLog = true;

                if (args.Length > 0)
                {
                    DebugLog.Add("Arguments detected.");
                    // Every argument is logged, but only "/uninstall" in any letter case and in
                    // any position changes behavior.
                    for (int i = 0; i < args.Length; i++)
                    {
                        DebugLog.Add("Argument " + (i + 1).ToString() + " : " + args[i]);
                        if (args[i].ToLower() == "/uninstall")
                        {
                            boolUninstallFlag = true;
                            DebugLog.Add("Uninstall argument detected.  boolUninstallFlag = 'true'");
                        }
                    }
                }

                if (boolUninstallFlag)
                {
                    /// Call methods for the uninstall segment of Main
                    DebugLog.Add("Entering Uninstall segment of Main");
                    ///THERMAL FLAGS UNINSTALLER
                    DebugLog.Add("Main: Attempting HP CoolSense1.0 Flag Uninstall.");
                    HPThermalAssistant asst = new HPThermalAssistant();

                    ///CoolSense1 Uninstall
                    object[] uninstallthermalflagres = asst.uninstallThermalFlag(DebugLog);
                    // Each thermal helper returns {int result, log}. The int is summed into
                    // intReturnCode, which chooses the exit code at the end.
                    int intUninstallThermalFlag1Result = (int)uninstallthermalflagres[0];
                    DebugLog = (List<String>)uninstallthermalflagres[1];
                    intReturnCode += intUninstallThermalFlag1Result;
                    DebugLog.Add("Main: uninstallThermalFlag = " + intUninstallThermalFlag1Result.ToString());
                    DebugLog.Add("Main: intReturnCode = " + intReturnCode.ToString());
                    DebugLog.Add("Main: HP CoolSense1.0 Flag Uninstall Attempt Complete.");

                    ///CoolSense2 Uninstall
                    DebugLog.Add("Main: Attempting HP CoolSense2.0 Flag Uninstall.");
                    // Runs regardless of the first uninstaller's result, so both thermal flags are
                    // attempted in one pass.
                    object[] uninstallCoolSense2FlagRes = asst.unInstallCoolSense2Flag(DebugLog);
                    int intUninstallThermalFlag2Result = (int)uninstallCoolSense2FlagRes[0];
                    DebugLog = (List<String>)uninstallCoolSense2FlagRes[1];
                    intReturnCode += intUninstallThermalFlag2Result;
                    DebugLog.Add("Main: intUninstallThermalFlag2Result = " + intUninstallThermalFlag2Result.ToString());
                    DebugLog.Add("Main: intReturnCode = " + intReturnCode.ToString());
                    DebugLog.Add("Main: HP CoolSense2.0 Flag Uninstall Attempt Complete.");


                    /// ACCESSORIES UNINSTALLER
                    AccessoriesInstall accinst = new AccessoriesInstall();
                    // This uninstaller returns a bare int and is not given the log.
                    int intUninstallAccessoriesFlagResult = accinst.uninstallAccessoriesFlag();
                    intReturnCode += intUninstallAccessoriesFlagResult;
                    DebugLog.Add("uninstallAccessoriesFlag = " + intUninstallAccessoriesFlagResult.ToString());
                    DebugLog.Add("Exiting Uninstall segment of Main" + Environment.NewLine + "Return code = " + intReturnCode.ToString());
                }
                else
                {
                    /// Call methods for the Install segment of Main.
                    DebugLog.Add("Entering Install segment of Main");
                    ///THERMAL FLAGS INSTALLER

                    //// New Detection Methods
                    HPThermalDetection td = new HPThermalDetection();
                    HPThermalAssistant asst = new HPThermalAssistant();
                    
                    // Whether the newer thermal application is present decides which flag
                    // installer runs: the second-version flag when it is found, otherwise the
                    // first-version flag gated by IsThermalSupported.
                    object[] detectCoolSense2res = td.DetectCoolSense2(DebugLog);
                    bool boolDetectCoolSense2 = (bool)detectCoolSense2res[0];
                    DebugLog = (List<String>)detectCoolSense2res[1];
                    DebugLog.Add("HPThermalDetection.DetectCoolSense2() = " + boolDetectCoolSense2);
                    if (!boolDetectCoolSense2)
                    {
                        /// CoolSense 1 Installer
                        DebugLog.Add("Entering HPThermalDetection: CoolSense 1 segment of main.");
                        object[] isTDRes = td.IsThermalSupported(DebugLog);
                        bool boolThermalSupport = (bool)isTDRes[0];
                        DebugLog = (List<String>)isTDRes[1];
                        DebugLog.Add("HPThermalDetection.IsThermalSupported() = " + boolThermalSupport);
                        // Debug mode forces this install even when both the hardware query and the
                        // product-name check fail.
                        if (boolThermalSupport || boolDebug)
                        {
                            DebugLog.Add("Entering CoolSense1 install segment of main");
                            object[] installthermalflagres = asst.installThermalFlag(DebugLog);
                            int intInstallThermalFlag1Result = (int)installthermalflagres[0];
                            DebugLog = (List<String>)installthermalflagres[1];
                            intReturnCode += intInstallThermalFlag1Result;
                            DebugLog.Add("Main: intUninstallThermalFlag1Result = " + intInstallThermalFlag1Result.ToString());
                            DebugLog.Add("Main: intReturnCode = " + intReturnCode.ToString());
                            DebugLog.Add("Main: HP CoolSense 1.0 Flag Uninstall Attempt Complete.");
                            DebugLog.Add("Exiting CoolSense1 Install segment of Main" + Environment.NewLine + "Return code = " + intReturnCode.ToString());
                        }
                    }
                    else
                    {
                        DebugLog.Add("Entering CoolSense 2.0 install segment of main.");
                        // This path needs no IsThermalSupported check and does not depend on debug
                        // mode.
                        object[] installCS2 = asst.InstallCoolSense2Flag(DebugLog);
                        int intInstallThermalFlag2Result = (int)installCS2[0];
                        intReturnCode += intInstallThermalFlag2Result;
                        DebugLog = (List<String>)installCS2[1];
                        DebugLog.Add("Main: intInstallThermalFlag2Result = " + intInstallThermalFlag2Result.ToString());
                        DebugLog.Add("Main: intReturnCode = " + intReturnCode.ToString());
                        DebugLog.Add("Main: HP CoolSense 2.0 Flag Install Attempt Complete.");
                        DebugLog.Add("Exiting CoolSense2 install segment of main.");
                    }

                    ////ACCESSORIES INSTALL
                    AccessoriesDetection ad = new AccessoriesDetection();
                    // Accessories are handled independently of whichever thermal path ran above.
                    bool boolaccpage = ad.IsAccessoriesPageResourceAvailable();
                    DebugLog.Add("AccessoriesDetection.IsAccessoriesPageResourceAvailable() = " + boolaccpage);
                    if (boolaccpage || boolDebug)
                    {
                        DebugLog.Add("Entering Accessories Install segment of main");
                        AccessoriesInstall accinst = new AccessoriesInstall();
                        // Like its uninstall counterpart, this returns a bare int and does not
                        // touch the log.
                        int intInstallAccessoriesFlagResult = accinst.installAccessoriesFlag();
                        intReturnCode += intInstallAccessoriesFlagResult;
                        DebugLog.Add("AccessoryInstall.installAccessoriesFlag(): Result = " + intInstallAccessoriesFlagResult.ToString());
                        DebugLog.Add("Exiting Accessories Install segment of Main" + Environment.NewLine + "Return code = " + intReturnCode.ToString());
                    }

                }



                // intReturnCode is the sum of every step's result. Only a total of 0 exits with 0;
                // for example, results 0 and 2 sum to 2, which exits with 1603.
                DebugLog.Add("Exiting Resource.EXE. Return code = " + intReturnCode);
                /// conditional logging.
                if (boolLog)
                {
                    // The log must be written before Environment.Exit, which ends the process at
                    // once.
                    strInstallLog = DebugLog.ToArray();
                    System.IO.File.WriteAllLines(strInstallLogFile, strInstallLog);
                }
                /// conditional return statement
                if (intReturnCode == 0) { System.Environment.Exit(0); }
                else { System.Environment.Exit(1603); }
            }
            catch (Exception e)
            {
                /// logging the error, if enabled.
                DebugLog.Add("Main catch statement error message = " + e.Message);
                // The catch also exits with 1603, so an exception in any step above counts as a
                // failed run.
                if (boolLog)
                {
                    strInstallLog = DebugLog.ToArray();
                    System.IO.File.WriteAllLines(strInstallLogFile, strInstallLog);
                }
                /// return statement.
                System.Environment.Exit(1603);
            }
        }



    }
}
