using System.Diagnostics;

namespace PririVio
{
    /// <summary>
    /// The suite's signature check: the install folder's GARRIRA_utils.exe /Verify, as the content
    /// updater runs it.
    /// </summary>
    internal static class Security
    {
        /// <summary>0 when the file is signed, the tool's exit code otherwise.</summary>
        internal static int verifyHPSignature(string fullPath)
        {
            ProcessStartInfo processInfo = new ProcessStartInfo();
            processInfo.FileName = ConfigHelper.getMainAppPath() + "GARRIRA_utils.exe";
            processInfo.Arguments = "/Verify \"" + fullPath + "\"";
            processInfo.WindowStyle = ProcessWindowStyle.Hidden;
            Process process = Process.Start(processInfo);
            process.WaitForExit();
            return process.ExitCode;
        }
    }
}
