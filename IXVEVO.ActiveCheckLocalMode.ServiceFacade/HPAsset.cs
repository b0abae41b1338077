/*
 * Runs an external inventory executable and reads values out of the XML file it writes.
 * HPAssetInit starts a persistent silent instance unless a process whose name begins with hpasset
 * is already present; HPAssetInventory launches a collection cycle and waits for it to exit;
 * HPAssetRelease waits until at most one such process remains, then launches the quit command. The
 * getters pass the XML path to private helpers that read one class and property through XmlHelper
 * and map the text to a result. Launch failures are logged and rethrown wrapped in
 * HPAssetFailedException.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Text.RegularExpressions;
using System.Threading;
using CoApp = IXVEVO.ActiveCheckLocalMode.ServiceFacade.ACLMConstants;

namespace IXVEVO.ActiveCheckLocalMode.ServiceFacade
{
    public static class HPAsset
    {
        /// <summary>
        /// Built once through PathHelper.Combine, so its segments are joined with forward slashes.
        /// </summary>
        private static readonly String hpasset = PathHelper.Combine(CoApp.AssetHomeConstant, "hpasset.exe");
        /// <summary>
        /// HPAssetInventory - run HPAsset.exe to collect the host telemetry
        /// </summary>
        public static void HPAssetInventory(string ini,string xmlout)
        {
            LogUtil.LogMsg("[ Starting] HPAssetInventory - Collecting telemetry.");

            // With no ini file present, the cycle switch stands alone with no value.
            string arguments = " /silent /newcycle";
            if (File.Exists(ini))
            {
                // The ini path follows the switch after a colon, quoted, with slashes turned into
                // backslashes; C:/cfg/a.ini gives /newcycle:"C:\cfg\a.ini".
                arguments = arguments + ":\"" + ini.Replace("/", "\\") + "\"";
            }

            if (!String.IsNullOrEmpty(xmlout))
            {
                // This runs outside the try below, so an unwritable output path throws the
                // validator's own exception before anything is launched, not an
                // HPAssetFailedException.
                FileValidator.ValidateWriteFile(xmlout);
                arguments = arguments + " /xmloutlite:\"" + xmlout.Replace("/", "\\") + "\"";
            }

            Process process = null;
            try
            {
                LogUtil.LogMsg("[ Watching] HPAssetInventory - Running HPAsset with parameters: " + arguments);
                // Run returns null when the start fails; the next call then throws, which the
                // catch logs and wraps.
                process = ProcessHelper.Run(hpasset, arguments);
                process.WaitForExit();
                process.Close();
                Thread.Sleep(2000);
                LogUtil.LogMsg("[Completed] HPAssetInventory - Collecting telemetry.");
            }
            catch (Exception e)
            {
                LogUtil.LogMsg("[  Aborted] HPAssetInventory - Failed to run HPAsset with parameters: " + arguments + "; reason is:" + e.Message);
                throw new HPAssetFailedException("HPAsset failed to run.", e);
            }
            
        }

        /// <summary>
        /// Get machine's sysId.
        /// </summary>
        public static string HPAssetGetSysId(string xml)
        {
            return GetSysId(xml);
        }

        /// <summary>
        /// Get machine's productLine.
        /// </summary>
        public static string HPAssetGetProductLine(string xml)
        {
            return GetProductLine(xml);
        }

        /// <summary>
        /// Get machine's CpcMachineType.
        /// </summary>
        public static string HPAssetGetCpcMachineType(string xml)
        {
            return GetCpcMachineType(xml);
        }

        /// <summary>
        /// Get machine's Architecture.
        /// </summary>
        public static string HPAssetGetArchitecture(string xml)
        {
            return GetArchitecture(xml);
        }

        /// <summary>
        /// Determines whether is IXVEVO Machine.
        /// </summary>
        public static bool HPAssetIsHPMachine(string xml)
        {
            Boolean isHPMachine = false;
            // Parses the helper's "true" or "false" text; a failed parse also leaves the result
            // false.
            Boolean.TryParse(IsHPMachine(xml), out isHPMachine);
            return isHPMachine;
        }

        /// <summary>
        /// HPAssetInit - run HPAsset.exe
        /// </summary>
        public static void HPAssetInit()
        {
            // If already, then return.
            if (ProcessHelper.ProcessRunning("hpasset"))
            {
                // Nothing checks that the running process is a persistent instance; any process
                // name starting with hpasset, in any case, counts.
                LogUtil.LogMsg("[     Info] HPAssetInit - hpasset already running.");
            }
            else
            {
                LogUtil.LogMsg("[ Watching] HPAssetInit - hpasset not running, trying to launch.");

                // Make sure hpasset exists.
                if (!File.Exists(hpasset))
                {
                    // A missing executable is reported as FileNotFoundException rather than
                    // wrapped like launch failures.
                    LogUtil.LogMsg("[  Aborted] HPAssetInit - Failed to launch hpasset, reason is HPAsset.exe doesn't exist:" + hpasset);
                    throw new FileNotFoundException("HPAsset.exe doesn't exist:" + hpasset);
                }

                // Launch hpasset.
                string arguments = " /silent /persist /utf8 ";
                try
                {
                    // The returned process is not waited on, because /persist keeps the instance
                    // alive; the two second sleep gives it time to start. A null return from Run
                    // is not detected here; the handle of a started one is released.
                    ProcessHelper.Run(hpasset, arguments)?.Close();
                    Thread.Sleep(2000);
                }
                catch (Exception e)
                {
                    LogUtil.LogMsg("[  Aborted] HPAssetInit - Failed to run HPAsset with parameters: " + arguments + "; reason is:" + e.Message);
                    throw new HPAssetFailedException("HPAsset fails to run.", e);
                }
                
                LogUtil.LogMsg("[Completed] HPAssetInit - hpasset started.");
            }
        }

        /// <summary>
        /// HPAssetRelease - Stop HPAsset
        /// </summary>
        public static void HPAssetRelease()
        {
            try
            {
                // Termination.
                LogUtil.LogMsg("[ Starting] HPAssetRelease - Terminating HPAsset.");
                // Polls once a second, with no time limit, until no more than one process whose
                // name starts with hpasset remains, so this call can block for as long as a second
                // such process keeps running.
                while (ProcessHelper.HasMultiHPAssetRunning())
                {
                    Thread.Sleep(1000);
                }

                // The quit request is a separate launch that is not waited on; a null from Run
                // makes Close throw, which the catch wraps.
                Process process = ProcessHelper.Run(hpasset, " /silent /quit ");
                process.Close();
                Thread.Sleep(1000);
                LogUtil.LogMsg("[Completed] HPAssetRelease - Terminating HPAsset.");
            }
            catch (Exception e)
            {
                LogUtil.LogMsg("[  Aborted] HPAssetRelease - Terminating HPAsset, reason is "+ e.Message);
                throw new HPAssetFailedException("HPAsset fails to release.", e);
            }
        }

        /// <summary>
        /// GetSysId
        /// </summary>
        private static string GetSysId(string xmlout)
        {
            // Falls back to MultiVendor for a manufacturer that does not match, and also when the
            // SystemID is anything other than fd in any case.
            string result = "MultiVendor";
            string manufacturer = XmlHelper.GetValue(xmlout, "Win32_ComputerSystem", "Manufacturer");
            LogUtil.LogMsg("[ Watching] GetSysId - manufacturer is " + manufacturer);
            // Lowercasing makes the test case-insensitive; a missing file or value gives an empty
            // manufacturer, which never matches.
            manufacturer = string.IsNullOrEmpty(manufacturer) ? string.Empty : manufacturer.ToLower();
            // Matches if the name contains either word or is exactly hp, so a manufacturer of "hp
            // inc" fails all three tests.
            if (!string.IsNullOrEmpty(manufacturer) &&
                (manufacturer.Contains("velvito") || manufacturer.Contains("solvorix") || manufacturer == "hp"))
            {
                string hpSystemId = XmlHelper.GetValue(xmlout, "HP_ComputerSystem", "SystemID");
                if (string.Compare(hpSystemId, "fd", true) == 0)
                {
                    string product = XmlHelper.GetValue(xmlout, "Win32_BaseBoard", "Product");
                    // Every h or H is stripped from the board product text, so X1hY gives X1Y; an
                    // empty product gives an empty result, not MultiVendor.
                    result = string.IsNullOrEmpty(product) ? string.Empty : Regex.Replace(product, "[hH]", "");
                }
            }
            LogUtil.LogMsg("[ Watching] GetSysId - result is " + result);
            return result;
        }

        /// <summary>
        /// GetProductLine
        /// </summary>
        private static string GetProductLine(string xmlout)
        {
            // Raw text of the element, or empty when the file, class or property is missing.
            string productLine = XmlHelper.GetValue(xmlout, "HP_ComputerSystem", "Family");
            return productLine;
        }

        /// <summary>
        /// GetCpcMachineType
        /// </summary>
        private static string GetCpcMachineType(string xmlout)
        {
            // Same lookup rule as the product line, returning the text unchanged.
            string CpcMachineType = XmlHelper.GetValue(xmlout, "Win32_SystemEnclosure", "ChassisTypes");
            return CpcMachineType;
        }

        /// <summary>
        /// GetArchitecture
        /// </summary>
        private static string GetArchitecture(string xmlout)
        {
            string architecture = XmlHelper.GetValue(xmlout, "Win32_Processor", "Architecture");
            // Empty or x86 in any case maps to 32-bit; every other value, whatever its text, maps
            // to 64-bit.
            if (string.IsNullOrEmpty(architecture) || architecture.ToUpper() == "X86")
            {
                architecture = "32-bit";
            }
            else
            {
                architecture = "64-bit";
            }
            return architecture;
        }

        /// <summary>
        /// IsHPMachine
        /// </summary>
        private static string IsHPMachine(string xmlout)
        {
            // Uses the same manufacturer test as GetSysId and returns the answer as text for
            // HPAssetIsHPMachine to parse.
            string isHPMachine = "false";
            string manufacturer = XmlHelper.GetValue(xmlout, "Win32_ComputerSystem", "Manufacturer");
            manufacturer = string.IsNullOrEmpty(manufacturer) ? string.Empty : manufacturer.ToLower();
            if (!string.IsNullOrEmpty(manufacturer) &&
                (manufacturer.Contains("velvito") || manufacturer.Contains("solvorix") || manufacturer == "hp"))
            {
                isHPMachine = "true";
            }
            return isHPMachine;
        }
    }
}
