// Stand-in for the NativeWifi wrapper of the Windows WLAN API (a device interface): only the members
// 003's network-check control calls. This machine has no WLAN service, so the client lists no interface.
namespace NativeWifi
{
    public static class Wlan
    {
        public enum Dot11BssType { Infrastructure = 1, Independent = 2, Any = 3 }
        public enum WlanGetAvailableNetworkFlags { IncludeAllAdhocProfiles = 1, IncludeAllManualHiddenProfiles = 2 }
        public enum WlanInterfaceState { NotReady = 0, Connected = 1, AdHocNetworkFormed = 2, Disconnecting = 3, Disconnected = 4 }
        public enum Dot11AuthAlgorithm { IEEE80211_Open = 1, IEEE80211_SharedKey = 2, WPA = 3, WPA_PSK = 4, WPA_None = 5, RSNA = 6, RSNA_PSK = 7 }

        public struct Dot11Ssid { public uint SSIDLength; public byte[] SSID; }
        public struct WlanAssociationAttributes { public uint wlanSignalQuality; }
        public struct WlanSecurityAttributes { public Dot11AuthAlgorithm dot11AuthAlgorithm; }

        public struct WlanConnectionAttributes
        {
            public WlanInterfaceState isState;
            public string profileName;
            public WlanAssociationAttributes wlanAssociationAttributes;
            public WlanSecurityAttributes wlanSecurityAttributes;
        }

        public struct WlanAvailableNetwork
        {
            public string profileName;
            public Dot11Ssid dot11Ssid;
            public Dot11BssType dot11BssType;
            public uint wlanSignalQuality;
            public bool securityEnabled;
            public Dot11AuthAlgorithm dot11DefaultAuthAlgorithm;
        }
    }

    public class WlanClient
    {
        public class WlanInterface
        {
            public Wlan.WlanInterfaceState InterfaceState { get; internal set; }
            public Wlan.WlanConnectionAttributes CurrentConnection { get; internal set; }
            /// <summary>
            /// The flags are ignored and the list is always empty, whereas the wrapper returns the
            /// networks the interface currently sees.
            /// </summary>
            public Wlan.WlanAvailableNetwork[] GetAvailableNetworkList(Wlan.WlanGetAvailableNetworkFlags flags) { return new Wlan.WlanAvailableNetwork[0]; }
        }

        public WlanInterface[] Interfaces { get { return new WlanInterface[0]; } }
    }
}
