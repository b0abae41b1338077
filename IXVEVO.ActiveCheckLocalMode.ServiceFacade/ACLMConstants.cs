/*
 * Collects the registry subkey paths and value names the ActiveCheck service facade uses. It also
 * resolves install folders once, in the static constructor, from the PATH value under each product
 * key in the local machine registry. The config and running-lock file paths are built by appending
 * fixed file names to the ActiveCheck folder.
 */
using System;
using Microsoft.Win32;

namespace IXVEVO.ActiveCheckLocalMode.ServiceFacade
{
    /// <summary>
    /// ACLM constants
    /// </summary>
    public struct ACLMConstants
    {
        /// <summary>
        /// Subkey paths are relative to SOFTWARE, since RegistryHelper strips any Software, HKLM or
        /// Wow6432Node segments itself.
        /// </summary>
        public const string CPSSSubKeyConstant = @"MellaDor\CPSS";

        public const string ACLMSubKeyConstant = @"MellaDor\CPSS\ActiveCheck";

        public const string HPAssetProcessConstant = "hpasset";
        public const string HPAssetSubKeyConstant = @"MellaDor\CPSS\HPAsset";

        public const string RegACLMArchitectureConstant = "Architecture";

        public const string RegACLMCancelConstant = "Cancel";

        public const string RegACLMCpcMachineTypeConstant = "CpcMachineType";

        public const string RegACLMProductLineConstant = "ProductLine";

        public const string RegACLMProgressConstant = "Progress";

        public const string RegACLMSysIDConstant = "SysID";

        public const string RegACLMTimestampConstant = "timestamp";

        public const string RegHpAssetTimestampConstant = "timestamp";

        public const string RegACLMExpirationTimeConstant = "expirationtime";

        public readonly static RegistryKey ACLMBaseRegistryKeyConstant;

        public readonly static string CPSSHomeConstant;

        public readonly static string ACLMHomeConstant;

        public readonly static string ACLMConfigFileConstant;

        public readonly static string ACLMRunningSemFileConstant;

        public readonly static string AssetHomeConstant;

        /// <summary>
        /// Runs once, before the first use of any static member. Each ReadReg call joins its subkey
        /// and PATH into one path whose last segment is the value name.
        /// </summary>
        static ACLMConstants()
        {
            ACLMBaseRegistryKeyConstant = Microsoft.Win32.Registry.LocalMachine;
            CPSSHomeConstant = PathHelper.Combine(RegistryHelper.ReadReg(CPSSSubKeyConstant, "PATH"));
            ACLMHomeConstant = PathHelper.Combine(RegistryHelper.ReadReg(ACLMSubKeyConstant, "PATH"));
            ACLMConfigFileConstant = ACLMHomeConstant + @"\ActiveCheck.config";
            ACLMRunningSemFileConstant = ACLMHomeConstant + @"\ACLMRunningLock.sem";
            AssetHomeConstant = PathHelper.Combine(RegistryHelper.ReadReg(HPAssetSubKeyConstant, "PATH"));
        }
    }
}
