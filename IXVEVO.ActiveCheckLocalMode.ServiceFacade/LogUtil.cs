/*
 * Appends timestamped lines to one text log under the TEMP folder and rotates it by size. Both
 * public loggers go through WriteMsg, which before each write checks whether the file has grown
 * past the limit and, if so, has StartNewLogFile shift the numbered backups up by one and move the
 * current log to _1. GetLogFileNumber supplies the highest backup number so the shift knows where
 * to start. WriteMsg swallows every file error, so a failed write is silently dropped.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;

namespace IXVEVO.ActiveCheckLocalMode.ServiceFacade
{
    public class LogUtil
    {
        /// <summary>
        /// Fixed when the type is first used; if TEMP is unset, concatenating null leaves the
        /// root-relative path \ACLM\ACLMLog.txt.
        /// </summary>
        static readonly String strFileName = Environment.GetEnvironmentVariable("TEMP") + "\\ACLM\\ACLMLog.txt";
        /// <summary>
        /// Compared with a strict greater-than before writing, so the line that takes the file past
        /// the limit is still appended and rotation happens on the next call.
        /// </summary>
        static int MaxTraceFileSize = 1048576;
        // 1MB

        /// <summary>
        /// Common logger.
        /// </summary>
        /// <param name="message">Log message</param>
        public static void LogMsg(string message)
        {
            WriteMsg(message);
        }

        /// <summary>
        /// Error logger.
        /// </summary>
        /// <param name="message">Log message</param>
        public static void LogErr(string message)
        {
            WriteMsg(BuildStackTrace(message));
        }

        /// <summary>
        /// WriteMsg - output as text format.
        /// </summary>
        /// <param name="message">output message</param>
        private static void WriteMsg(string message)
        {
            try
            {
                if (!Directory.Exists(Path.GetDirectoryName(strFileName)))
                {
                    Directory.CreateDirectory(Path.GetDirectoryName(strFileName));
                }

                // Each line is local time as year/month/day hours:minutes:seconds, a dash, the
                // message and a newline, encoded as UTF-8.
                byte[] bytes = Encoding.UTF8.GetBytes(DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss") + " - " + message + Environment.NewLine);
                FileStream logFile = new FileStream(strFileName, FileMode.Append, FileAccess.Write);
                // Length is the size before this message, since Append opens at the end without
                // truncating.
                if (logFile.Length > MaxTraceFileSize)
                {
                    logFile.Close();
                    logFile.Dispose();
                    StartNewLogFile();
                    // The current log file has just been moved to _1, so Append starts a fresh,
                    // empty file; if the move failed, the message goes on the end of the old one.
                    logFile = new FileStream(strFileName, FileMode.Append, FileAccess.Write);
                }
                logFile.Write(bytes, 0, bytes.Length);
                logFile.Close();
            }
            catch (Exception)
            {
                // Do nothing
            }
        }

        /// <summary>
        /// Get stack trace.
        /// </summary>
        private static string BuildStackTrace(string message)
        {
            // true asks for file and line details where symbols are available; the trace starts in
            // this method, so its frame and LogErr's appear at the top.
            StackTrace stackTrace = new StackTrace(true);
            // 1 means to work with the stack trace from the calling method; 0 means within this method itself
            stackTrace.GetFrame(1);
            StringBuilder stackTraceInfo = new StringBuilder(message);
            stackTraceInfo.Append(Environment.NewLine);
            stackTraceInfo.Append("  StackTrace is: ");
            stackTraceInfo.Append(stackTrace.ToString());
            return stackTraceInfo.ToString();
        }

        /// <summary>
        /// Get Log File Number.
        /// </summary>
        private static int GetLogFileNumber()
        {
            int logNumber = 0;
            try
            {
                // When the current log is absent, the search is skipped and 0 returned.
                if (File.Exists(strFileName))
                {
                    if (!Directory.Exists(Path.GetDirectoryName(strFileName)))
                    {
                        Directory.CreateDirectory(Path.GetDirectoryName(strFileName));
                    }

                    string baseDir = Path.GetDirectoryName(strFileName);
                    string fileName = Path.GetFileNameWithoutExtension(strFileName);

                    // The wildcard also returns ACLMLog.txt itself; the regex below leaves it out.
                    string[] files = Directory.GetFiles(baseDir, fileName + "*");
                    string pattern = @"ACLMLog_(\d*)\.txt";

                    Regex regex = new Regex(pattern, RegexOptions.Compiled);
                    foreach (string f in files)
                    {
                        Match match = regex.Match(f);
                        // For a file that does not match, group 1 has an empty value, so TryParse
                        // fails and the file is skipped; backups _3 and _7 give 7.
                        if (match != null && match.Groups.Count >= 1)
                        {
                            int fileNumber;
                            string strLogNumber = match.Groups[1].Value;
                            if (int.TryParse(strLogNumber, out fileNumber) && fileNumber >= logNumber)
                            {
                                logNumber = fileNumber;
                            }
                        }
                    }
                }
            }
            catch
            {
            }
            return logNumber;
        }

        /// <summary>
        /// Back up current log file.
        /// </summary>
        private static void StartNewLogFile()
        {
            try
            {
                int number = GetLogFileNumber();
                string baseDir = Path.GetDirectoryName(strFileName);
                string fileName = Path.GetFileNameWithoutExtension(strFileName);
                string extension = Path.GetExtension(strFileName);

                // Move the older log files to new number.
                if (number > 0)
                {
                    // With backups numbered 9 or higher, the highest one is deleted first to free
                    // a slot.
                    if (number >= 9)
                    {
                        if (File.Exists(Path.Combine(baseDir, fileName + "_" + number + extension)))
                        {
                            File.Delete(Path.Combine(baseDir, fileName + "_" + number + extension));
                        }
                    }

                    // Counting down moves _8 to _9 before _7 to _8, so each target name has
                    // already been vacated; with _1 to _9 present, _9 is deleted, the rest shift
                    // up, and at most nine backups remain.
                    for (int i = 8; i > 0; i--)
                    {
                        string file = Path.Combine(baseDir, fileName + "_" + i + extension);
                        if (File.Exists(file))
                        {
                            File.Move(file, Path.Combine(baseDir, fileName + "_" + (i + 1) + extension));
                        }
                    }
                }

                // Backup current log file.
                if (File.Exists(strFileName))
                {
                    // The current log becomes _1, leaving its name free for WriteMsg to create a
                    // new file.
                    File.Move(strFileName, Path.Combine(baseDir, fileName + "_" + 1 + extension));
                }
            }
            catch
            {
            }
        }
    }
}
