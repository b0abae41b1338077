/*
 * Checks ahead of time that a path can be written or read by performing the file operation and
 * letting its exception reach the caller. ValidateWriteFile creates a probe file next to the
 * target, named by GetTempFileName, writes one byte and deletes it. ValidateReadFile opens the
 * target itself for reading and closes it at once. Neither returns a value: success is the absence
 * of an exception.
 */
using System;
using System.IO;
using System.Text;
using System.Reflection;
using System.Security;

namespace IXVEVO.ActiveCheckLocalMode.ServiceFacade
{
    public static class FileValidator
    {
        /// <exception cref="ArgumentNullException"></exception>
        /// <exception cref="ArgumentOutOfRangeException"></exception>
        /// <exception cref="PathTooLongException"></exception>
        /// <exception cref="DirectoryNotFoundException"></exception>
        /// <exception cref="IOException"></exception>
        /// <exception cref="UnauthorizedAccessException"></exception>
        /// <exception cref="SecurityException"></exception>
        public static void ValidateWriteFile(string path)
        {
            // The parameter name for the argument exceptions comes from this method's own
            // metadata, so it is always "path".
            ParameterInfo[] paramInfos = MethodBase.GetCurrentMethod().GetParameters();
            if (path == null)
            {
                throw new ArgumentNullException(paramInfos[0].Name);
            }
            if (path.Length == 0)
            {
                throw new ArgumentOutOfRangeException(paramInfos[0].Name);
            }

            // The probe goes in the same directory as the target, so a missing directory or denied
            // write there surfaces here.
            string tempFilePath = GetTempFileName(path);
            try
            {
                using (FileStream stream = new FileStream(tempFilePath, FileMode.Create, FileAccess.ReadWrite))
                {
                    using (BinaryWriter writer = new BinaryWriter(stream))
                    {
                        // A single boolean is enough to prove the stream accepts data; the writer
                        // and stream are disposed before the finally deletes the file.
                        writer.Write(false);
                    }
                }
            }
            catch (ArgumentNullException)
            {
                // These clauses rethrow unchanged, so every exception, listed or not, reaches the
                // caller once the finally has run.
                throw;
            }
            catch (PathTooLongException)
            {
                throw;
            }
            catch (DirectoryNotFoundException)
            {
                throw;
            }
            catch (IOException)
            {
                throw;
            }
            catch (UnauthorizedAccessException)
            {
                throw;
            }
            catch (SecurityException)
            {
                throw;
            }
            finally
            {
                try
                {
                    // Cleanup errors are swallowed so they never replace the probe's own
                    // exception; deleting a probe file that was never created does not throw.
                    File.Delete(tempFilePath);
                }
                catch (Exception)
                {
                }
            }
        }

        /// <exception cref="ArgumentNullException"></exception>
        /// <exception cref="ArgumentOutOfRangeException"></exception>
        /// <exception cref="PathTooLongException"></exception>
        /// <exception cref="DirectoryNotFoundException"></exception>
        /// <exception cref="FileNotFoundException"></exception>
        /// <exception cref="IOException"></exception>
        /// <exception cref="UnauthorizedAccessException"></exception>
        /// <exception cref="SecurityException"></exception>
        public static void ValidateReadFile(string path)
        {
            ParameterInfo[] paramInfos = MethodBase.GetCurrentMethod().GetParameters();
            if (path == null)
            {
                throw new ArgumentNullException(paramInfos[0].Name);
            }
            if (path.Length == 0)
            {
                throw new ArgumentOutOfRangeException(paramInfos[0].Name);
            }

            FileStream stream = null;
            try
            {
                // Opening with read access is the whole test: it fails when the file is missing or
                // unreadable, and nothing is read from it.
                stream = new FileStream(path, FileMode.Open, FileAccess.Read);
            }
            catch (ArgumentNullException)
            {
                throw;
            }
            catch (PathTooLongException)
            {
                throw;
            }
            catch (DirectoryNotFoundException)
            {
                throw;
            }
            catch (FileNotFoundException)
            {
                throw;
            }
            catch (IOException)
            {
                throw;
            }
            catch (UnauthorizedAccessException)
            {
                throw;
            }
            catch (SecurityException)
            {
                throw;
            }
            finally
            {
                try
                {
                    if (stream != null)
                    {
                        // The stream exists only if the open succeeded; any error while closing it
                        // is ignored.
                        stream.Close();
                    }
                }
                catch (Exception)
                {
                }
            }
        }

        /// <summary>
        /// get a temp file name beside the path to test if file can be written
        /// </summary>
        private static string GetTempFileName(string path)
        {
            // The last character of the path is dropped and a digit takes its place; for example
            // C:\out.xml gives the candidates C:\out.xm0 to C:\out.xm9.
            StringBuilder tempFilePath = new StringBuilder(path.Substring(0, path.Length - 1));
            bool isAllExist = true;

            // choose the first file name that does not exist
            for (int i = 0; i < 10; i++)
            {
                // Append adds the digit before the test; each existing candidate has that one
                // digit removed again so the next try starts from the bare prefix.
                if (!File.Exists(tempFilePath.Append(i).ToString()))
                {
                    isAllExist = false;
                    break;
                }
                else
                {
                    tempFilePath.Remove(tempFilePath.Length - 1, 1);
                }
            }

            // use the first file name
            if (isAllExist)
            {
                // When all ten candidates exist, the name ending in 0 is returned although that
                // file is present.
                tempFilePath.Append(0);
            }

            return tempFilePath.ToString();
        }
    }
}
