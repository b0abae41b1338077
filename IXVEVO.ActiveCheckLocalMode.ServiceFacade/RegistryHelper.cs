/*
 * Reads and writes values under HKEY_LOCAL_MACHINE\SOFTWARE from a backslash-separated path whose
 * last segment is the value name. Both directions normalise the path the same way and try the
 * managed RegistryKey API first. When that yields nothing or fails, they walk the key segment by
 * segment through RegOpenKeyEx in the 32-bit registry view, using reflection on private framework
 * members to get and wrap the native handles. Every failure is swallowed, so ReadReg returns an
 * empty or null string and WriteReg returns false.
 */
using System;
using System.Text;
using System.Reflection;
using Microsoft.Win32;
using System.Runtime.InteropServices;
using System.Runtime.ConstrainedExecution;
using Microsoft.Win32.SafeHandles;
using System.ComponentModel;
using System.Text.RegularExpressions;

namespace IXVEVO.ActiveCheckLocalMode.ServiceFacade
{
    public static class RegistryHelper
    {
        /// <summary>
        /// Access masks passed to RegOpenKeyEx as samDesired; WriteKey replaces ReadKey rather than
        /// adding to it.
        /// </summary>
        private enum RegistryRights : int
        {
            ReadKey = 131097,
            WriteKey = 131078
        }

        /// <summary>
        /// View flags OR'ed into the access mask; only KEY_WOW64_32KEY is used, which opens the
        /// 32-bit view even from a 64-bit process.
        /// </summary>
        private enum RegWow64Options
        {
            None = 0,
            KEY_WOW64_64KEY = 0x0100,
            KEY_WOW64_32KEY = 0x0200
        }


        /// <summary>
        /// Returns 0 on success and a Win32 error code otherwise; on success phkResult holds a new
        /// key handle that must be closed.
        /// </summary>
        [DllImport("advapi32.dll", CharSet = CharSet.Unicode, EntryPoint = "RegOpenKeyEx")]
        public static extern int RegOpenKeyEx(IntPtr hKey, string subKey, uint ulOptions, int samDesired, out IntPtr phkResult);

        /// <summary>
        /// Joining with a backslash makes keyName the last path segment, which ReadReg(string)
        /// treats as the value name.
        /// </summary>
        public static string ReadReg(string subKey, string keyName)
        {
            return ReadReg(subKey + "\\" + keyName);
        }

        public static string ReadReg(string key)
        {
            string str = string.Empty;
            if (!string.IsNullOrEmpty(key))
            {
                // Example: HKLM\Software\MellaDor\CPSS\PATH splits into five segments; the loop
                // drops HKLM and Software, builds the subkey MellaDor\CPSS and leaves PATH as the
                // value name.
                string[] dirs = Regex.Split(key, @"\\");
                StringBuilder sb = new StringBuilder();
                for (int i = 0; i < dirs.Length - 1; i++)
                {
                    if (!string.IsNullOrEmpty(dirs[i]) && String.Compare("Software", dirs[i], true) != 0 &&
                       String.Compare("HKEY_LOCAL_MACHINE", dirs[i], true) != 0 && String.Compare("HKLM", dirs[i], true) != 0
                       && String.Compare("Wow6432Node", dirs[i], true) != 0)
                    {
                        sb.Append(dirs[i]);
                        // The separator is skipped only after the segment just before the value
                        // name: for MellaDor, CPSS, PATH it appends MellaDor\ and then CPSS.
                        if (i < dirs.Length - 2)
                        {
                            sb.Append('\\');
                        }
                    }
                }
                string subkey = sb.ToString();
                // A path with no backslash leaves the subkey empty and uses the whole path as the
                // value name.
                string name = dirs[dirs.Length - 1];
                RegistryKey hklm = Microsoft.Win32.Registry.LocalMachine;
                try
                {
                    // A missing key makes GetValue throw on null, and a non-string value makes the
                    // cast throw; either way the catch leaves str as it was.
                    RegistryKey software = hklm.OpenSubKey("SOFTWARE");
                    RegistryKey sys = software.OpenSubKey(subkey);
                    str = (string)sys.GetValue(name);
                    // Closed at once: an open key keeps the values it read, and Cancel is written
                    // by another domain.
                    sys.Close();
                    software.Close();
                }
                catch
                {
                    // no-op
                }
                // Also taken when the value exists but is null or empty, not only when the managed
                // read threw.
                if (string.IsNullOrEmpty(str))
                {
                    try
                    {
                        //x64 
                        RegistryKey subRegKey = null;
                        // Each level is reopened with the 32-bit flag, so the whole chain stays in
                        // that view; a missing level makes RegOpenKeyEx fail and OpenSubKey throw.
                        RegistryKey parentKey = OpenSubKey(hklm, "SOFTWARE", false, RegistryHelper.RegWow64Options.KEY_WOW64_32KEY);
                        string[] subDirs = Regex.Split(subkey, @"\\");
                        for (int j = 0; j < subDirs.Length; j++)
                        {
                            subRegKey = OpenSubKey(parentKey, subDirs[j], false, RegistryHelper.RegWow64Options.KEY_WOW64_32KEY);
                            // The parent is closed as soon as its child is open, so at most two
                            // handles are held and only the last one remains after the loop.
                            parentKey.Close();
                            parentKey = subRegKey;
                        }
                        str = (string)subRegKey.GetValue(name);
                        subRegKey.Close();
                    }
                    catch
                    {
                        //no-op
                    }
                }
            }
            return str;
        }

        public static bool WriteReg(string subKey, string keyName, object value)
        {
            return WriteReg(subKey + "\\" + keyName, value);
        }

        public static bool WriteReg(string key, object value)
        {
            bool bsucceed = false;
            if (!string.IsNullOrEmpty(key))
            {
                string[] dirs = Regex.Split(key, @"\\");
                StringBuilder sb = new StringBuilder();
                for (int i = 0; i < dirs.Length - 1; i++)
                {
                    if (!string.IsNullOrEmpty(dirs[i]) && String.Compare("Software", dirs[i], true) != 0 &&
                        String.Compare("HKEY_LOCAL_MACHINE", dirs[i], true) != 0 && String.Compare("HKLM", dirs[i], true) != 0
                        && String.Compare("Wow6432Node", dirs[i], true) != 0)
                    {
                        sb.Append(dirs[i]);
                        if (i < dirs.Length - 2)
                        {
                            sb.Append('\\');
                        }
                    }
                }
                string subkey = sb.ToString();
                string name = dirs[dirs.Length - 1];
                RegistryKey hklm = Microsoft.Win32.Registry.LocalMachine;
                try
                {
                    // Only a 32-bit process writes through the managed API; a 64-bit process
                    // always falls through to the 32-bit view below, so both land in the same
                    // view. Off Windows there is one view and no advapi32: the managed API writes.
                    if (IntPtr.Size == 4 || Environment.OSVersion.Platform == PlatformID.Unix) //x86
                    {
                        // CreateSubKey creates any missing levels of the subkey, unlike the native
                        // fallback below, which only opens existing ones.
                        RegistryKey software = hklm.OpenSubKey("SOFTWARE", true);
                        RegistryKey sys = software.CreateSubKey(subkey);
                        // Stored under the name as given, the name ReadReg looks it up by.
                        sys.SetValue(name, value);
                        sys.Close();
                        software.Close();
                        bsucceed = true;
                    }
                }
                catch
                { }

                // A 64-bit process reaches here without trying the managed path; a 32-bit one
                // reaches it only after that path threw.
                if (!bsucceed)
                {
                    try
                    {
                        //X64 
                        RegistryKey subRegKey = null;
                        RegistryKey parentKey = OpenSubKey(hklm, "SOFTWARE", true, RegistryHelper.RegWow64Options.KEY_WOW64_32KEY);
                        string[] subDirs = Regex.Split(subkey, @"\\");
                        for (int i = 0; i < subDirs.Length; i++)
                        {
                            subRegKey = OpenSubKey(parentKey, subDirs[i], true, RegistryHelper.RegWow64Options.KEY_WOW64_32KEY);
                            parentKey.Close();
                            parentKey = subRegKey;
                        }
                        // If any level of the key chain does not exist, the walk throws before
                        // this point and WriteReg returns false.
                        subRegKey.SetValue(name, value);
                        subRegKey.Close();
                        bsucceed = true;
                    }
                    catch
                    { }
                }
            }
            return bsucceed;
        }

        /// <summary>
        /// Returns null when the parent is null or has a zero handle, and throws Win32Exception
        /// when RegOpenKeyEx returns non-zero.
        /// </summary>
        private static RegistryKey OpenSubKey(RegistryKey parentKey, string subKeyName, bool writable, RegWow64Options options)
        {
            RegistryKey subKey = null;
            if (parentKey != null && RegistryHelper.GetRegistryKeyHandle(parentKey) != IntPtr.Zero)
            {
                int registryRights = ((int)RegistryRights.ReadKey);
                if (writable)
                {
                    registryRights = ((int)RegistryRights.WriteKey);
                }
                IntPtr subKeyHandle;
                // For a read in the 32-bit view the mask is 131097 | 0x0200.
                int result = RegOpenKeyEx(RegistryHelper.GetRegistryKeyHandle(parentKey), subKeyName, 0, registryRights | (int)options, out subKeyHandle);
                if (result != 0)
                {
                    throw new Win32Exception("Exception encountered opening registry key.");
                }
                // The key owns the handle, so closing the returned key closes it.
                subKey = RegistryHelper.PointerToRegistryKey(subKeyHandle, writable, true);
            }
            return subKey;
        }

        /// <summary>
        /// Reads the private hkey field of RegistryKey by reflection; DangerousGetHandle adds no
        /// reference, so the raw handle is valid only while the key stays open.
        /// </summary>
        private static IntPtr GetRegistryKeyHandle(RegistryKey registryKey)
        {
            Type type = typeof(RegistryKey);
            FieldInfo field = type.GetField("hkey", (BindingFlags.NonPublic | BindingFlags.Instance));
            SafeHandle safeHandle = (SafeHandle)field.GetValue(registryKey);
            IntPtr handle = safeHandle.DangerousGetHandle();
            return handle;
        }

        /// <summary>
        /// Wraps a raw handle by calling two non-public constructors: SafeRegistryHandle(IntPtr,
        /// bool) and then RegistryKey(SafeRegistryHandle, bool).
        /// </summary>
        private static RegistryKey PointerToRegistryKey(IntPtr hKey, bool writable, bool ownsHandle)
        {
            BindingFlags privateConstructors = BindingFlags.NonPublic | BindingFlags.Instance;
            // The type is looked up by name in the assembly that defines
            // SafeHandleZeroOrMinusOneIsInvalid; a null type or constructor makes the next call
            // throw NullReferenceException.
            Type safeRegistryHandleType = typeof(SafeHandleZeroOrMinusOneIsInvalid).Assembly.GetType("Microsoft.Win32.SafeHandles.SafeRegistryHandle");
            Type[] safeRegistryHandleConstructorTypes = new Type[] { typeof(IntPtr), typeof(bool) };
            ConstructorInfo safeRegistryHandleConstructor = safeRegistryHandleType.GetConstructor(privateConstructors, null, safeRegistryHandleConstructorTypes, null);
            object safeHandle = safeRegistryHandleConstructor.Invoke(new object[] { hKey, ownsHandle });
            Type registryKeyType = typeof(RegistryKey);
            Type[] registryKeyConstructorTypes = new Type[] { safeRegistryHandleType, typeof(bool) };
            ConstructorInfo registryKeyConstructor = registryKeyType.GetConstructor(privateConstructors, null, registryKeyConstructorTypes, null);
            RegistryKey result = (RegistryKey)registryKeyConstructor.Invoke(new object[] { safeHandle, writable });
            return result;
        }
    }
}
