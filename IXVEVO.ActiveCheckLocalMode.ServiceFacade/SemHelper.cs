using System;
using System.IO;

namespace IXVEVO.ActiveCheckLocalMode.ServiceFacade
{
    /// <summary>
    /// A single-instance guard that uses the existence of a lock file together with registry
    /// markers.
    /// </summary>
    public class SemHelper
    {
        static SemHelper()
        {
        }

        /// <summary>
        /// Shared static field, so concurrent calls to Lock can overwrite it.
        /// </summary>
        private static FileStream semaphoreStream;

        /// <summary>
        /// Lock - add new file mutex of ACLM running instance 
        /// </summary>
        /// <param name="sem">ACLM running instance file</param>
        /// <returns>whether if it locked</returns>
        public static bool Lock(string sem)
        {
            // Returns true only when this call created the file. An existing file, or any failure,
            // returns false.
            LogUtil.LogMsg(string.Format("[ Starting] Lock - semaphore file {0}", sem));
            bool isLocked = false;
            try
            {
                // If semaphore file don't exist
                if (!File.Exists(sem))
                {
                    // Create the mutex file
                    semaphoreStream = new FileStream(sem, FileMode.CreateNew, FileAccess.Write);
                    LogUtil.LogMsg(string.Format("[ Watching] Lock - Semaphore file : {0} not exists and created.", sem));

                    // Set data flag for ACLM
                    string ts = DateTime.Now.ToString("yyyyMMddHHmm");
                    // The registry markers are written only when the lock is newly taken. WriteReg
                    // reports a failed write by its result and never throws, so the lock holds.
                    RegistryHelper.WriteReg("Velvito-Calmelix\\CPSS\\ActiveCheck", "timestamp", ts);
                    RegistryHelper.WriteReg("Velvito-Calmelix\\CPSS\\HPAsset", "timestamp", ts);
                    // "10" is stored as a string; its unit is not set here.
                    RegistryHelper.WriteReg("Velvito-Calmelix\\CPSS\\ActiveCheck", "expirationtime", "10");

                    isLocked = true;
                }
                else
                {

                    LogUtil.LogMsg(string.Format("[ Watching] Lock - Semaphore file : {0} already exists.", sem));
                }
            }
            catch
            {
            }
            finally
            {
                // The file is closed at once, so it holds no OS lock. Only its existence marks the
                // instance. The stream from an earlier call may be closed again.
                if (semaphoreStream != null)
                {
                    semaphoreStream.Close();
                }
            }

            LogUtil.LogMsg(string.Format("[Completed] Lock - Semaphore file : {0} with result = {1}", sem, isLocked));
            return isLocked;
        }

        /// <summary>
        /// UnLock - delete file mutex of ACLM running instance
        /// </summary>
        /// <param name="sem">ACLM running instance file</param>
        /// <returns>whether if it unlocked.</returns>
        public static bool UnLock(string sem)
        {
            // File.Delete does not fail when the file is missing, so this also clears the markers
            // when there was no lock.
            LogUtil.LogMsg(string.Format("[ Starting] UnLock - semaphore file {0}", sem));
            bool isUnLocked = false;
            try
            {
                // Delete mutex file.
                File.Delete(sem);

                //Clear ACLM registry for local scan data flag 
                RegistryHelper.WriteReg("Velvito-Calmelix\\CPSS\\ActiveCheck", "timestamp", "");
                RegistryHelper.WriteReg("Velvito-Calmelix\\CPSS\\HPAsset", "timestamp", "");
                RegistryHelper.WriteReg("Velvito-Calmelix\\CPSS\\ActiveCheck", "expirationtime", "");

                isUnLocked = true;
            }
            catch
            {
            }

            LogUtil.LogMsg(string.Format("[Completed] UnLock - Semaphore file : {0} with result = {1}", sem, isUnLocked));

            return isUnLocked;
        }
    }
}
