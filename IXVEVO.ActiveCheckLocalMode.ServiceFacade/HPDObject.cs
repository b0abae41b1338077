using System;
using System.Diagnostics;
using System.IO;
using CoApp = IXVEVO.ActiveCheckLocalMode.ServiceFacade.ACLMConstants;

namespace IXVEVO.ActiveCheckLocalMode.ServiceFacade
{
    /// <summary>
    /// Wraps the issue detector executable, which sits beside the inventory collector: runs it on
    /// an issue list and writes (or appends) the issue results.
    /// </summary>
    public static class HPDObject
    {
        private static readonly String hpdobject = PathHelper.Combine(CoApp.AssetHomeConstant, "hpdobject.exe");

        /// <summary>
        /// HPDObjectRun - run hpdobject.exe /xmlin:"in" /xmlout:"out" [/append]
        /// </summary>
        public static void HPDObjectRun(string xmlin, string xmlout, bool append)
        {
            LogUtil.LogMsg("[ Starting] HPDObjectRun - Detecting issues.");

            // Throws before anything is launched if the output location cannot be written.
            FileValidator.ValidateWriteFile(xmlout);
            string arguments = " /xmlin:\"" + xmlin.Replace("/", "\\") + "\" /xmlout:\"" + xmlout.Replace("/", "\\") + "\"" + (append ? " /append" : "");

            Process process = null;
            try
            {
                LogUtil.LogMsg("[ Watching] HPDObjectRun - Running HPDObject with parameters: " + arguments);
                process = ProcessHelper.Run(hpdobject, arguments);
                process.WaitForExit();
                process.Close();
                LogUtil.LogMsg("[Completed] HPDObjectRun - Detecting issues.");
            }
            catch (Exception e)
            {
                LogUtil.LogMsg("[  Aborted] HPDObjectRun - Failed to run HPDObject with parameters: " + arguments + "; reason is:" + e.Message);
                throw new HPDObjectFailedException("HPDObject failed to run.", e);
            }
        }
    }
}
