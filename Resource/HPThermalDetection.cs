/*
 * Decides whether the machine qualifies for the thermal flag and whether the newer thermal
 * application is already installed, and reports each answer together with a running debug log.
 * IsThermalSupported combines two checks. TestThermalSupport asks the hpCasl command layer for
 * "Diags.ThermalControl". TestProductName reads the WMI product name through GetProductName,
 * normalizes it with ParseProductName and matches it against strArraySupportedProductNames.
 * DetectCoolSense2 separately inspects a registry value read through the shared CommonFunctions
 * instance. Each of these four methods returns a two-element array holding a bool and the DebugLog
 * list it was given, and turns caught exceptions into false.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Management;
using System.Text.RegularExpressions;

namespace Resource
{
    class HPThermalDetection
    {
        /// <summary>
        /// Shared helper instance; DetectCoolSense2 uses it to read the registry value it tests.
        /// </summary>
        static CommonFunctions cf = new CommonFunctions();
        static string strAppPath = cf.getHPSAPath();

        /// <summary>
        /// Returns {true, log} only when both the thermal-control query and the product-name match
        /// succeed, and {false, log} in every other case, including a caught exception.
        /// </summary>
        public Object[] IsThermalSupported(List<String> DebugLog)
        {
            Object[] returnset = new Object[2];
            try
            {
                /// Do the tests pass?
                Object[] testThermalSupportResult = TestThermalSupport(DebugLog);
                // Both tests run before their results are combined, so the log records both
                // outcomes even when the first one fails.
                bool boolThermalSupport = (bool)testThermalSupportResult[0];
                // The list taken back from the result array is the same list passed in, because
                // the test methods add to their parameter and return it.
                DebugLog = (List<String>)testThermalSupportResult[1];
                Object[] testProductNameResult = TestProductName(DebugLog);
                bool boolProductName = (bool)testProductNameResult[0];
                DebugLog = (List<String>)testProductNameResult[1];
                DebugLog.Add("HPThermalDetection.IsThermalSupported().TestThermalSupport() = " + boolThermalSupport);
                DebugLog.Add("HPThermalDetection.IsThermalSupported().TestProductName() = " + boolProductName);

                // Return Yes if thermal is supported and product name is good.
                if (boolThermalSupport && boolProductName)
                {
                    returnset[0] = true; returnset[1] = DebugLog;
                    return returnset;
                }
                // By Default, do not install it.
                returnset[0] = false; returnset[1] = DebugLog;
                return returnset;
            }
            catch (Exception e)
            {
                // Any failure, including an unexpected type in a returned array, is reported as
                // unsupported instead of reaching Main.
                DebugLog.Add("HPThermalDetection.IsThermalSupported(): catch statement Error = " + e.Message);
                returnset[0] = false; returnset[1] = DebugLog;
                return returnset;
            }
        }

        /// <summary>
        /// Reports true when the normalized, lowercased product name contains any entry of
        /// strArraySupportedProductNames. Example: "Model Alpha 15 (X1)" becomes "ModelAlpha15",
        /// then "modelalpha15", and it matches only if some list entry is a substring of that text.
        /// </summary>
        private object[] TestProductName(List<String> DebugLog)
        {
            Object[] returnset = new Object[2];
            try
            {
                DebugLog.Add("Entering HPThermalDetection.IsThermalSupported().TestProductName()");

                ///parse the head of the product name.
                string productName = GetProductName();
                DebugLog.Add("HPThermalDetection.IsThermalSupported().TestProductName().GetProductName() = " + productName);
                productName = ParseProductName(productName);
                DebugLog.Add("HPThermalDetection.IsThermalSupported().TestProductName().ParseProductName() = " + productName);
                // Lowercasing is required because the list entries are lowercase and
                // String.Contains compares case-sensitively.
                productName = productName.ToLower();

                /// Loop through each name to check for a match.
                int i = 0;
                // GetProductName and ParseProductName return an empty string on failure, and that
                // case is logged separately as an invalid name and answered with false.
                if (!String.IsNullOrEmpty(productName))
                {
                    DebugLog.Add("HPThermalDetection.IsThermalSupported().TestProductName() productName is not Null or Empty");
                    DebugLog.Add("HPThermalDetection.IsThermalSupported().TestProductName(): Entering FOR loop");
                    for (i = 0; i < strArraySupportedProductNames.Length; i++)
                    {
                        // This is a substring match, so model text before or after an entry still
                        // matches, and the first hit ends the search.
                        if (productName.Contains(strArraySupportedProductNames[i]))
                        {
                            DebugLog.Add("HPThermalDetection.IsThermalSupported().TestProductName(): Product match found.");
                            returnset[0] = true; returnset[1] = DebugLog;
                            return returnset;
                        }
                    }
                    DebugLog.Add("HPThermalDetection.IsThermalSupported().TestProductName(): Exiting FOR loop");
                    DebugLog.Add("HPThermalDetection.IsThermalSupported().TestProductName(): No product match found.");
                    returnset[0] = false; returnset[1] = DebugLog;
                    return returnset;
                }
                DebugLog.Add("HPThermalDetection.IsThermalSupported().TestProductName(): Product name not valid.");
                returnset[0] = false; returnset[1] = DebugLog;
                return returnset;
            }
            catch (Exception e)
            {
                DebugLog.Add("HPThermalDetection.IsThermalSupported().TestProductName(): catch statement Error = " + e.Message);
                returnset[0] = false; returnset[1] = DebugLog;
                return returnset;
            }
        }

        /// <summary>
        /// Only e_OK from the "Diags.ThermalControl" query counts as support. UNSUPPORTED_OPERATION
        /// and every other return code give false on separate logging paths, and so does an
        /// exception from the call.
        /// </summary>
        private object[] TestThermalSupport(List<String> DebugLog)
        {
            Object[] returnset = new Object[2];
            try
            {
                DebugLog.Add("Entering HPThermalDetection.IsThermalSupported().TestThermalSupport()");

                HPCASLresults.hpCasl.enReturnCode eRetCode = HPCASLresults.hpCasl.enReturnCode.e_BAD_PARAMS;
                Object oData = null;
                eRetCode = HPCASLresults.hpCasl.Command.Get("Diags.ThermalControl", out oData);

                DebugLog.Add("HPThermalDetection.IsThermalSupported().TestThermalSupport(): eRetCode = " + eRetCode.ToString());

                if (eRetCode == HPCASLresults.hpCasl.enReturnCode.e_OK)
                {
                    DebugLog.Add("Entering HPThermalDetection.IsThermalSupported().TestThermalSupport(): eRetCode = enReturnCode.e_OK section");
                    returnset[0] = true; returnset[1] = DebugLog;
                    return returnset;
                }
                else if (eRetCode == HPCASLresults.hpCasl.enReturnCode.UNSUPPORTED_OPERATION)
                {
                    DebugLog.Add("Entering HPThermalDetection.IsThermalSupported().TestThermalSupport(): eRetCode = enReturnCode.e_NOT_SUPPORTED section");
                    returnset[0] = false; returnset[1] = DebugLog;
                    return returnset;
                }

                DebugLog.Add("HPThermalDetection.IsThermalSupported().TestThermalSupport(): eRetCode != e_NOT_SUPPORTED || e_OK");
                returnset[0] = false; returnset[1] = DebugLog;
                return returnset;
            }
            catch (Exception e)
            {
                DebugLog.Add("HPThermalDetection.IsThermalSupported().TestThermalSupport() catch statement Error = " + e.Message);
                returnset[0] = false; returnset[1] = DebugLog;
                return returnset;
            }
        }

        /// <summary>
        /// Returns the Name of the first Win32_ComputerSystemProduct instance WMI yields. It
        /// returns an empty string if no instance exists, or if the query or the ToString call
        /// throws. The searcher is disposed on every path through the finally block.
        /// </summary>
        private string GetProductName()
        {
            ManagementObjectSearcher objSearch = new ManagementObjectSearcher("Select Name from Win32_ComputerSystemProduct");
            string ProdName = String.Empty;
            try
            {
                foreach (ManagementObject obj in objSearch.Get())
                {
                    ProdName = obj["Name"].ToString();
                    // Only the first instance is read, and any further instances are ignored.
                    break;
                }
                return ProdName;
            }
            catch
            {
                return ProdName;
            }
            finally
            {
                objSearch.Dispose();
            }
        }
        /// <summary>
        /// This method returns the product name up to but not including the "(" character, with all whitespace removed.
        /// </summary>
        private string ParseProductName(string productName)
        {
            try
            {
                // Example: "Model Alpha 15 (X1)" is cut to "Model Alpha 15 ", then loses all
                // whitespace to give "ModelAlpha15". A name that starts with "(" yields an empty
                // string.
                if (productName.Contains("("))
                {
                    productName = productName.Substring(0, productName.IndexOf('('));
                    productName = Regex.Replace(productName, @"\s", "");
                    return productName;
                }
                productName = Regex.Replace(productName, @"\s", "");
                return productName;
            }
            catch (Exception)
            {
                // A null input throws on Contains and lands here, so TestProductName gets an empty
                // string instead of null.
                return String.Empty;
            }
        }

        private string GetSystemID()
        {
            ManagementObjectSearcher objSearch = new ManagementObjectSearcher("Select Product  from Win32_BaseBoard");
            string strSysID = String.Empty;
            try
            {
                foreach (ManagementObject obj in objSearch.Get())
                {
                    strSysID = obj["Product"].ToString();
                    break;
                }
                return strSysID;
            }
            catch
            {
                return strSysID;
            }
            finally
            {
                objSearch.Dispose();
            }
        }

        static string[] strArrayHPThermalSYSID = {	"158E","158F",
			"1656",
			"1657",
			"1658",
			"1659",
			"165A",
			"166C",
			"1611",
			"1592",
			"1593",
			"1594",

			"1656",
			"1657",
			"1658",

			"1596",
			"1599",
			"159A",
			"1597",
			
			"1666",
			"1667",
			"166D",
			"166E",
			"1668",
			"1669",
			"166F",
			"1670",
			
			"1688",
			"1693",
			"1694",
			"1695",
			"1696",
			
			"1689",
			"1649",
			"164A",
			"164B",
			
			"366A",
			"366B",
			"366C",
			
			"166A",
			"166B",
			"1671",
			"1672",
			
			"165C",
			"165D",
			"165E",
			"165F",
			
			"1697",
			"1698",
			
			"1646",
			"1647",
			"1664",
			"1665",
			
			"159B",
			"1660",
			"1661",
			"1662",
			"1663",
			
			"164C",
			"164D",
			"164E",
			
			"1650",
			"1651" };

        /// <summary>
        /// Lowercase entries, compared as substrings against the squeezed, lowercased product name
        /// in TestProductName.
        /// </summary>
        static string[] strArraySupportedProductNames = { "pavilion", "envy" };

        /// <summary>
        /// Reports true when the registry value read by cf.RegistryReaderSoftware contains the
        /// executable name tested below, compared case-insensitively. A null value would throw on
        /// ToLower and is reported as false through the catch.
        /// </summary>
        public Object[] DetectCoolSense2(List<String> DebugLog)
        {
            Object[] returnset = new Object[2];
            try
            {
                DebugLog.Add("HPThermalDetection.DetectCoolSense2(): Entering method.");
                ///DETECT COOLSENSE 2
                object[] regres = cf.RegistryReaderSoftware(@"MellaDor\HP CoolSense\CoolSensePath", DebugLog);
                // The reader's result is unpacked in the same pair convention used here: the value
                // first, the log second.
                string HPPath = (string)regres[0];
                DebugLog = (List<String>)regres[1];

                /// Test whether CoolSense is already installed.
                if (HPPath.ToLower().Contains(@"coolsense.exe"))
                {
                    DebugLog.Add("HPThermalDetection.DetectCoolSense2(): CoolSense2 detected.");
                    returnset[0] = true; returnset[1] = DebugLog;
                    return returnset;
                }

                DebugLog.Add("HPThermalDetection.DetectCoolSense2(): CoolSense2 not detected.");
                returnset[0] = false; returnset[1] = DebugLog;
                return returnset;
            }
            catch (Exception e)
            {
                DebugLog.Add("HPThermalDetection.DetectCoolSense2(): Catch statement = " + e.Message);
                returnset[0] = false; returnset[1] = DebugLog;
                return returnset;
            }
        }


    }
}
