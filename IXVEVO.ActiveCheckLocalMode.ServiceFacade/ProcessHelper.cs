/*
 * Wraps process handling: starting a program with no window, detecting running processes by a name
 * prefix, killing a process together with its descendants, and polling a named event for a stop
 * signal. Kills find children by asking WMI for each process's parent ID, then recurse before
 * killing the parent itself. The only shared state is the static event handle, which each stop
 * check replaces.
 */
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Management;
using System.Threading;
using SecAccessControl = System.Security.AccessControl;

namespace IXVEVO.ActiveCheckLocalMode.ServiceFacade
{
    public static class ProcessHelper
    {
        /// <summary>
        /// Holds the handle opened by the last WasStopRequested call; the next call closes it
        /// before opening a new one.
        /// </summary>
        private static EventWaitHandle stopEvent = null;
        /// <summary>
        /// Start failures are logged and return null instead of throwing, so callers must check the
        /// result.
        /// </summary>
        public static Process Run(string fileName, string cmdLine)
        {
            Process pro = null;
            try
            {
                ProcessStartInfo startInfo = new ProcessStartInfo();
                startInfo.CreateNoWindow = true;
                startInfo.UseShellExecute = false;
                startInfo.FileName = fileName;
                startInfo.WindowStyle = ProcessWindowStyle.Maximized;
                startInfo.Arguments = cmdLine;
                pro = Process.Start(startInfo);
            }
            catch (Exception e)
            {
                LogUtil.LogMsg(e.Message);
            }

            return pro;
        }

        /// <summary>
        /// Find and kill process with id specified.
        /// </summary>
        /// <param name="id">Process ID</param>
        public static void FindAndKillProcess(int id)
        {
            killProcess(id);
        }

        /// <summary>
        /// Counts processes whose name starts with hpasset in any case and reports true only for
        /// two or more; any enumeration error yields false.
        /// </summary>
        public static Boolean HasMultiHPAssetRunning()
        {
            Boolean result = false;
            try
            {
                int processCount = 0;
                Process[] processes = Process.GetProcesses();
                foreach (Process p in processes)
                {
                    if (p.ProcessName.StartsWith("hpasset", true, CultureInfo.CurrentCulture))
                    {
                        processCount++;
                    }
                }
                result = processCount > 1 ? true : false;
            }
            catch (Exception)
            {
            }
            return result;
        }

        /// <summary>
        /// Check whether a process with the specified name is running
        /// </summary>
        /// <param name="name">The name of the process</param>
        /// <returns>True -if a process with the name is running; false - otherwise</returns>
        public static Boolean ProcessRunning(string name)
        {
            Boolean result = false;
            try
            {
                Process[] ps = Process.GetProcesses();
                foreach (Process p in ps)
                {
                    
                    // A case-insensitive prefix test, so hpasset matches HPAsset and also any
                    // longer name beginning that way; errors leave the result false.
                    if (p.ProcessName.StartsWith(name, true, CultureInfo.CurrentCulture))
                    {
                        result = true;
                        break;
                    }
                }
            }
            catch (Exception)
            {
            }

            return result;
        }

        /// <summary>
        /// Find and kill processes with name start with input name.
        /// </summary>
        /// <param name="name">name of process</param>
        public static void FindAndKillProcess(string name)
        {
            LogUtil.LogMsg(String.Format("\t\tKill all threads whose name start with \"{0}\"", name));
            Process[] processes = Process.GetProcesses();
            foreach (Process p in processes)
            {
                // Unlike the checks above, this prefix test is case-sensitive.
                if (p.ProcessName.StartsWith(name, StringComparison.CurrentCulture) )
                {
                    killProcess(p.Id);
                }
            }
        }

        /// <summary>
        /// Check process is tend to stop
        /// </summary>
        /// <param name="name">name of process</param>
        /// <returns>Is stop requested</returns>
        public static bool WasStopRequested(string name)
        {
            bool wasStopRequested = false;
            try
            {
                if (stopEvent != null)
                {
                    stopEvent.Close();
                }
                // Only read and synchronize rights are requested, enough to wait on the event; a
                // missing event gives false, while other errors propagate.
                stopEvent = EventWaitHandle.OpenExisting(name,
                    SecAccessControl.EventWaitHandleRights.ReadPermissions | SecAccessControl.EventWaitHandleRights.Synchronize);
                // A zero timeout polls the current state without blocking; true means the event is
                // signalled.
                wasStopRequested = stopEvent.WaitOne(0, false);
            }
            catch (WaitHandleCannotBeOpenedException)
            {
            }
            catch (DirectoryNotFoundException)
            {
            }
            return wasStopRequested;
        }

        /// <summary>
        /// Kill process with ID specified.
        /// </summary>
        /// <param name="pid">Process ID</param>
        private static void killProcess(int pid)
        {
            // Every process whose parent is pid is killed first, depth first, so descendants go
            // before the process itself; each level queries WMI once for every running process.
            Process[] ps = Process.GetProcesses(); //遍历所有进程的父进程找到关闭进程的所有子进程
            for (int i = 0; i < ps.Length; i++)
            {
                if (getParentProcess(ps[i].Id) == pid)
                {
                    killProcess(ps[i].Id);
                }
            }
            try
            {
                Process p = Process.GetProcessById(pid);
                // Failures for a process that has exited, cannot be found or cannot be terminated
                // are swallowed so the rest of the tree is still handled.
                p.Kill(); //关闭进程
            }
            catch (ArgumentException)
            {
            }
            catch (Win32Exception)
            {
            }
            catch (NotSupportedException)
            {
            }
            catch (InvalidOperationException)
            {
            }
        }

        /// <summary>
        /// Get parent process ID.
        /// </summary>
        /// <param name="Id">Process</param>
        /// <returns>Parent process ID</returns>
        private static int getParentProcess(int Id)
        {
            int parentPid = 0;
            // Looks the process up by its handle property, which holds the process ID; a lookup
            // failure returns -1, which matches no real ID.
            using (ManagementObject management = new ManagementObject("win32_process.handle='" + Id.ToString() + "'"))
            {
                try
                {
                    management.Get();
                    parentPid = Convert.ToInt32(management["ParentProcessId"]);
                }
                catch (ManagementException)
                {
                    parentPid = -1;
                }
            }
            return parentPid;
        }
    }
}
