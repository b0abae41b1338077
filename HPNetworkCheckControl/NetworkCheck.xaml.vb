' Checks the local network for a WPF control. runScan calls updateStatus, which picks the active
' adapter from System.Net.NetworkInformation and derives the local IP, gateway, router MAC and
' wireless details. It then checks internet reachability and the public IP, and sets image names
' that describe the state. After that, ScanWirelessForNetworks fills a collection of visible
' wireless networks through the NativeWifi WlanClient. Results are cached in private fields behind
' read-only properties, so they reflect the last update, except IPAddress, which resolves again on
' each read. The constructor reads a registry debug flag, creates the WLAN client, and creates a
' Computer object whose network-availability event also triggers updateStatus; other public
' methods test URLs, renew DHCP leases and launch Windows help or diagnostics.
Imports System.Net
Imports System.Net.Sockets
Imports Microsoft.Win32
Imports NativeWifi
Imports System.Reflection
Imports System.Management

Partial Public Class NetworkCheck

    ''' <summary>
    ''' Turns on debugging to write log files
    ''' </summary>
    Private isDebug As Boolean = False ' turn on debugging here
    ''' <summary>
    ''' Folder under the machine-wide application data path; debugMessage writes its log to a "logs"
    ''' subfolder here, which it creates on demand.
    ''' </summary>
    Public appDataFolder As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) + "\MellaDor\HPNetworkCheck"
    ''' <summary>
    ''' debugMessage opens this in append mode for each message, then closes it and sets it back to
    ''' Nothing, so it is Nothing between calls.
    ''' </summary>
    Public logFile As IO.StreamWriter

    ''' <summary>
    ''' ARP request used by getMacAddress. DestIP is the IPv4 address's four bytes read into an
    ''' Int32, SrcIP 0 lets the system choose the source, pMacAddr receives the hardware address,
    ''' and PhyAddrLen passes in the buffer size.
    ''' </summary>
    <Runtime.InteropServices.DllImport("iphlpapi.dll", EntryPoint:="SendARP", ExactSpelling:=True, CharSet:=Runtime.InteropServices.CharSet.Ansi, SetLastError:=True)> _
    Public Shared Function SendARP(ByVal DestIP As Int32, ByVal SrcIP As Int32, _
    ByVal pMacAddr() As Byte, ByRef PhyAddrLen As Int32) As Int32
    End Function

    ''' <summary>
    ''' Reports whether the system sees an internet connection; isInternetConnected ignores the
    ''' flags written to Description.
    ''' </summary>
    <Runtime.InteropServices.DllImport("wininet.dll")> _
    Private Shared Function InternetGetConnectedState(<Runtime.InteropServices.Out()> ByRef Description As Int32, ByVal ReservedValue As Int32) As Boolean
    End Function

    ''' <summary>
    ''' Stays Nothing when the constructor fails to create the client; getCurrentWirelessConnection
    ''' and ScanWirelessForNetworks check for that and return without querying.
    ''' </summary>
    Private wifi As WlanClient

    ''' <summary>
    ''' Created in the constructor. It supplies the computer name, the current availability used by
    ''' runScan, and the availability-changed event that reruns updateStatus.
    ''' </summary>
    Dim mycomputer As Microsoft.VisualBasic.Devices.Computer

    Public ReadOnly Property ComputerName() As String
        Get
            Return _computerName
        End Get
    End Property
    Private _computerName As String

    ''' <summary>
    ''' Cleared before the internet IP check in updateStatus and set again whenever WebBrowser1
    ''' finishes a navigation.
    ''' </summary>
    Private browserLoadCompleted As Boolean = True

    Public ReadOnly Property IPAddress() As String
        Get
            ' Unlike the other properties, this one resolves the host's first IPv4 address on
            ' every read and caches it; if getting the host name throws, the previous cached value
            ' is returned.
            Try
                _IPAddress = getIPAddress(Dns.GetHostName())
            Catch ex As Exception
                If isDebug Then debugMessage("Exception in IPAddress: " & ex.Message)
            End Try
            Return _IPAddress
        End Get
    End Property
    Private _IPAddress As String = ""

    Public ReadOnly Property WanIP() As String
        Get
            Return _wanIP
        End Get
    End Property
    Private _wanIP As String

    Public ReadOnly Property GatewayIPAddress() As String
        Get
            Return _gatewayIPAddress
        End Get
    End Property
    Private _gatewayIPAddress As String

    Public ReadOnly Property RouterSSID() As String
        Get
            Return _routerSSID
        End Get
    End Property
    Private _routerSSID As String

    Public ReadOnly Property SignalStrength() As Integer
        Get
            Return _signalStrength
        End Get
    End Property
    Private _signalStrength As Integer = 0

    Public ReadOnly Property Security() As String
        Get
            Return _security
        End Get
    End Property
    Private _security As String

    ''' <summary>
    ''' Disconnected is chosen only when no interface other than loopback or tunnel is up; Wireless
    ''' versus Wired is decided from the adapter's name and description.
    ''' </summary>
    Public Enum connectionType
        Wired
        Wireless
        Disconnected
    End Enum

    Public ReadOnly Property NetworkType() As connectionType
        Get
            Return _networkType
        End Get
    End Property
    Private _networkType As connectionType

    Public ReadOnly Property Adapter() As String
        Get
            Return _adapter
        End Get
    End Property
    Private _adapter As String

    Public ReadOnly Property MacAddress() As String
        Get
            Return _macAddress
        End Get
    End Property
    Private _macAddress As String

    Public ReadOnly Property RouterMacAddress() As String
        Get
            Return _routerMac
        End Get
    End Property
    Private _routerMac As String

    ''' <summary>
    ''' Set only by updateStatus, together with BottomImageName, from availability, signal quality
    ''' and whether a public IP was found.
    ''' </summary>
    Public ReadOnly Property TopImageName() As String
        Get
            Return _topImageName
        End Get
    End Property
    Private _topImageName As String

    Public ReadOnly Property BottomImageName() As String
        Get
            Return _bottomImageName
        End Get
    End Property
    Private _bottomImageName As String

    ''' <summary>
    ''' Raised by mycomputer's network object when availability changes; it reruns the whole status
    ''' update using the new availability value.
    ''' </summary>
    Private Sub MyComputerNetwork_NetworkAvailabilityChanged(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.Devices.NetworkAvailableEventArgs)
        updateStatus(e.IsNetworkAvailable)
    End Sub

    ''' <summary>
    ''' Returns the first IPv4 address listed for the host and skips IPv6 entries. A host with only
    ''' ::1 and fe80:: addresses gives "", as does a lookup that throws.
    ''' </summary>
    Private Function getIPAddress(ByVal host As String) As String
        Dim result As String = ""
        Dim tempIPAddress As System.Net.IPAddress
        Try
            Dim ips() As System.Net.IPAddress = System.Net.Dns.GetHostAddresses(host)
            For Each tempIPAddress In ips
                If tempIPAddress.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                    result = tempIPAddress.ToString
                    Exit For
                End If
            Next
        Catch ex As Exception
            If isDebug Then debugMessage("Exception in getIPAddress: " & ex.Message)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Rebuilds the cached status fields in a fixed order: adapter and gateway, local MAC, router
    ''' MAC, wireless details, top image, public IP, then bottom image. Later steps read fields set
    ''' by earlier ones, so reordering them changes the results.
    ''' </summary>
    Private Sub updateStatus(ByVal isNetworkAvailable As Boolean)
        If isDebug Then debugMessage("entered updateStatus")
        Dim hostName As String = System.Net.Dns.GetHostName()
        _computerName = mycomputer.Name
        _IPAddress = getIPAddress(Dns.GetHostName())
        Dim activeOnlineNic As System.Net.NetworkInformation.NetworkInterface = Nothing
        Dim activeNic As System.Net.NetworkInformation.NetworkInterface = Nothing
        Dim nicList As String = ""
        Dim addrs As System.Net.NetworkInformation.GatewayIPAddressInformationCollection
        _gatewayIPAddress = ""
        ' Each up interface other than loopback or tunnel becomes activeNic, so when no interface
        ' qualifies as online the last up one wins. The first with a usable gateway becomes
        ' activeOnlineNic and ends the loop.
        For Each iface As System.Net.NetworkInformation.NetworkInterface In System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
            nicList &= iface.Description & " (" & iface.NetworkInterfaceType.ToString & ")" & vbNewLine
            If iface.NetworkInterfaceType <> System.Net.NetworkInformation.NetworkInterfaceType.Loopback And iface.NetworkInterfaceType <> System.Net.NetworkInformation.NetworkInterfaceType.Tunnel Then
                If iface.OperationalStatus = System.Net.NetworkInformation.OperationalStatus.Up Then
                    activeNic = iface
                    Try
                        addrs = iface.GetIPProperties.GatewayAddresses
                        If addrs.Count > 0 Then _gatewayIPAddress = addrs.Item(0).Address.ToString
                    Catch ex As Exception

                    End Try
                    If _gatewayIPAddress <> "" And Not _gatewayIPAddress = "0.0.0.0" Then
                        activeOnlineNic = iface
                        Exit For
                    End If
                End If
            End If
        Next
        If isDebug Then debugMessage("adapters enumerated: " & vbNewLine & nicList)

        ' Set when the chosen adapter's name or description contains "wireless" in any case; it
        ' gates the WLAN queries and the wireless image names below.
        Dim isActiveNicWireless As Boolean = False
        ' activeOnlineNic is preferred; activeNic is the fallback when no up interface had a
        ' usable gateway.
        If activeOnlineNic Is Nothing Then
            If activeNic Is Nothing Then
                _networkType = connectionType.Disconnected
                _adapter = ""
            Else
                _adapter = activeNic.Description
                If isDebug Then debugMessage("activeNic desc: " & _adapter & "; Name=" & activeNic.Name)
                If activeNic.Name.ToLower.Contains("wireless") Or _adapter.ToLower.Contains("wireless") Then
                    _networkType = connectionType.Wireless
                    isActiveNicWireless = True
                Else
                    _networkType = connectionType.Wired
                End If
            End If
        Else
            _adapter = activeOnlineNic.Description
            If isDebug Then debugMessage("activeOnlineNic desc: " & _adapter & "; Name=" & activeOnlineNic.Name)
            If activeOnlineNic.Name.ToLower.Contains("wireless") Or _adapter.ToLower.Contains("wireless") Then
                _networkType = connectionType.Wireless
                isActiveNicWireless = True
            Else
                _networkType = connectionType.Wired
            End If
        End If

        ' The MAC is built as uppercase hex pairs joined by colons, e.g. bytes 0, 27, 160 give
        ' "00:1B:A0". It stays "" when no adapter was chosen or reading the address throws.
        Dim oldMac As String = _macAddress
        Dim mac As String = ""
        Try
            If activeOnlineNic Is Nothing Then
                If activeNic Is Nothing Then
                    'no mac available
                Else
                    For Each macOct As Byte In activeNic.GetPhysicalAddress().GetAddressBytes
                        If mac <> "" Then mac &= ":"
                        mac &= macOct.ToString("X2")
                    Next
                End If
            Else
                For Each macOct As Byte In activeOnlineNic.GetPhysicalAddress().GetAddressBytes
                    If mac <> "" Then mac &= ":"
                    mac &= macOct.ToString("X2")
                Next
            End If

        Catch ex As Exception
            If isDebug Then debugMessage("Exception in updateStatus, while attempting to get mac address of the nic: " & ex.Message)
        End Try
        _macAddress = mac

        Try
            ' The router MAC is looked up by ARP only when a gateway string exists. An all-zero
            ' answer means nothing was filled in, and it is stored as "".
            If _gatewayIPAddress = "" Then
                _routerMac = ""
            Else
                Dim tempMac As String = getMacAddress(_gatewayIPAddress)
                If tempMac = "00:00:00:00:00:00" Then
                    _routerMac = ""
                Else
                    _routerMac = tempMac
                End If

            End If

        Catch ex As Exception
            If isDebug Then debugMessage("Exception in updateStatus, while attempting to get mac address of gateway: " & ex.Message)
            _routerMac = ""
        End Try

        ' The wireless fields are reset first, so a wired or disconnected result never keeps
        ' values from an earlier wireless update.
        _signalStrength = 0
        _security = ""
        _routerSSID = ""

        If isActiveNicWireless Then
            ' Each attribute is read in its own Try, so one failure does not clear the others.
            ' Signal quality goes through its string form into the Integer field and stays 0 if
            ' that throws.
            Dim connectedSSID As Wlan.WlanConnectionAttributes = getCurrentWirelessConnection()
            Try
                _routerSSID = connectedSSID.profileName
            Catch ex As Exception
                _routerSSID = ""
            End Try
            Try
                _signalStrength = connectedSSID.wlanAssociationAttributes.wlanSignalQuality.ToString
            Catch ex As Exception
            End Try
            Try
                _security = connectedSSID.wlanSecurityAttributes.dot11AuthAlgorithm.ToString
            Catch ex As Exception
                _security = ""
            End Try
        End If

        ' Processes pending Windows Forms messages before the slower internet checks start.
        System.Windows.Forms.Application.DoEvents()

        ' When the network is unavailable, the local IP resolved above is cleared. The top image
        ' keeps the no-connection name unless a wireless signal replaces it below.
        If isNetworkAvailable Then
            _topImageName = "topwiredconnectionok"
        Else
            _topImageName = "topnoconnection"
            _bottomImageName = "bottomnoconnection"
            _IPAddress = ""
        End If

        ' Signal quality picks one of six top images, tested from the highest band down: 75 fails
        ' >= 80 and matches >= 70, giving "topwirelessconnection4", while 15 gives
        ' "topwirelessconnection0". The block after the internet check always replaces the bottom
        ' name set here.
        If _signalStrength > 0 Then
            Select Case _signalStrength
                Case Is >= 80
                    _topImageName = "topwirelessconnection5"
                Case Is >= 70
                    _topImageName = "topwirelessconnection4"
                Case Is >= 60
                    _topImageName = "topwirelessconnection3"
                Case Is >= 40
                    _topImageName = "topwirelessconnection2"
                Case Is >= 20
                    _topImageName = "topwirelessconnection1"
                Case Is < 20
                    _topImageName = "topwirelessconnection0"
            End Select
            _bottomImageName = "bottomwirelessconnectionnointernet"
        End If

        ' Cleared so the bottom image below reflects only this update's internet check.
        _wanIP = ""

        ' The public IP is looked up only when the availability flag and the wininet check agree.
        ' The first call fetches it synchronously without the browser. Only if that yields an
        ' address does checkInternetIP run again on the UI thread with its default argument, which
        ' navigates WebBrowser1 to the same URL.
        If isNetworkAvailable Then
            If isInternetConnected() Then
                Try
                    browserLoadCompleted = False
                    checkInternetIP(False)
                    If _wanIP <> "" Then
                        Me.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Normal, New checkInternetIPDelegate(AddressOf checkInternetIP))
                    End If
                Catch ex As Exception
                    If isDebug Then debugMessage("Exception in updateStatus, while invoking checkInternetIP: " & ex.Message)
                End Try
            End If
        End If

        ' A public IP gives an internet image for the active link type. Without one, the image
        ' shows no internet on that link, or no connection when the network is unavailable.
        If _wanIP = "" Then
            If isNetworkAvailable = True Then
                If isActiveNicWireless Then
                    _bottomImageName = "bottomwirelessconnectionnointernet"
                Else
                    _bottomImageName = "bottomwiredconnectionnointernet"
                End If
            Else
                _bottomImageName = "bottomnoconnection"
            End If
        Else
            If isActiveNicWireless Then
                _bottomImageName = "bottomwirelessconnectioninternet"
            Else
                _bottomImageName = "bottomwiredconnectioninternet"
            End If
        End If

    End Sub
    ''' <summary>
    ''' Parameterless so Dispatcher.Invoke can call checkInternetIP, whose optional argument then
    ''' takes its default of True.
    ''' </summary>
    Delegate Sub checkInternetIPDelegate()

    ''' <summary>
    ''' Builds one request URL from a fixed tool parameter and the value from getProductLine. With
    ''' postMetrics True it only navigates WebBrowser1 there and leaves _wanIP untouched; with False
    ''' it downloads the page and extracts the public IP into _wanIP.
    ''' </summary>
    Public Sub checkInternetIP(Optional ByVal postMetrics As Boolean = True)
        If isDebug Then debugMessage("entered checkInternetIP with postMetrics = " & postMetrics.ToString)
        Dim url As String = "http://metrics.example/helpandsupport/psg/networkCheck.asp?"
        url &= "fromTool=YOUR_TOOL_ID"

        url &= "&GBU=" & getProductLine()

        If postMetrics Then
            Try
                Dim metricsUri As Uri = New Uri(url)
                WebBrowser1.Navigate(metricsUri)
            Catch ex As Exception
                If isDebug Then debugMessage("Exception in checkInternetIP, while navigating to url on webbrowser1: " & ex.Message)
            End Try
        Else
            Try
                Dim req As Net.HttpWebRequest = WebRequest.Create(url)
                Dim resp As HttpWebResponse = req.GetResponse()
                Dim sr As IO.StreamReader = New IO.StreamReader(resp.GetResponseStream)
                _wanIP = sr.ReadToEnd
                resp.Close()
                sr.Close()
                ' The IP is taken from eight characters past the start of "<BODY>", that is past
                ' the six-character tag and two more characters, up to the next newline. Parsing
                ' it as an IP address makes any other text throw, which resets _wanIP to "".
                Dim beginIP As Integer = _wanIP.IndexOf("<BODY>") + 8
                _wanIP = _wanIP.Substring(beginIP, _wanIP.IndexOf(vbNewLine, beginIP) - beginIP)
                Dim ip As System.Net.IPAddress
                ip = System.Net.IPAddress.Parse(_wanIP)
            Catch ex As Exception
                If isDebug Then debugMessage("Exception in checkInternetIP, while getting response from webrequest: " & ex.Message)
                _wanIP = ""
            End Try

        End If
        If isDebug Then debugMessage("exiting checkInternetIP with postMetrics = " & postMetrics.ToString)
    End Sub

    Private Sub WebBrowser1_Navigated(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigationEventArgs) Handles WebBrowser1.Navigated
        browserLoadCompleted = True
    End Sub

    ''' <summary>
    ''' Reads the first SystemFamily value of MS_SystemInformation in root\wmi and keeps only its
    ''' zero-based characters 9 and 10, e.g. "ABCDEFGHIJKL" gives "JK". A shorter value is returned
    ''' whole, and a failed query returns "".
    ''' </summary>
    Private Function getProductLine() As String
        Dim result As String = ""
        Try
            Dim query As String = "Select SystemFamily from MS_SystemInformation"
            Dim searcher As New ManagementObjectSearcher("root\wmi", query)
            For Each info As ManagementObject In searcher.Get()
                result = CStr(info("SystemFamily"))
                Exit For
            Next
        Catch ex As Exception
            If isDebug Then debugMessage("Exception in getProductLine: " & ex.Message)
        End Try
        If result <> "" AndAlso result.Length >= 11 Then result = result.Substring(9, 2)
        Return result
    End Function

    ''' <summary>
    ''' Wraps InternetGetConnectedState; updateStatus uses only the Boolean, and the returned flags
    ''' are discarded.
    ''' </summary>
    Private Function isInternetConnected() As Boolean
        Dim dwFlags As Long
        'When a NIC is connected, and device does not connect to the internet, the API returns FALSE. however, when the NIC is not connected
        'the API returns an ecxeption and the program terminates.
        Return InternetGetConnectedState(dwFlags, 0)
    End Function

    ''' <summary>
    ''' Replaces WebBrowser1 with a new instance, makes it the entire Content of this control and
    ''' attaches the Navigated handler to it.
    ''' </summary>
    Public Sub resetBrowser()
        Try
            WebBrowser1 = Nothing
            WebBrowser1 = New System.Windows.Controls.WebBrowser
            Me.Content = WebBrowser1
            AddHandler WebBrowser1.Navigated, AddressOf WebBrowser1_Navigated
        Catch ex As Exception
            If isDebug Then debugMessage("Exception in resetBrowser: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Entry point for a full check: it refreshes status with the current availability and then
    ''' lists wireless networks. An exception in updateStatus skips the wireless scan.
    ''' </summary>
    Public Sub runScan()
        If isDebug Then debugMessage("entered runSan")
        Try
            updateStatus(mycomputer.Network.IsAvailable)
            ScanWirelessForNetworks()
        Catch ex As Exception
            If isDebug Then debugMessage("Exception in runScan: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Formats six colon-separated hex pairs from whatever SendARP leaves in a buffer that starts
    ''' as six zero bytes. An unfilled buffer therefore yields "00:00:00:00:00:00", which
    ''' updateStatus treats as no router MAC.
    ''' </summary>
    Private Function getMacAddress(ByVal remoteIP As String)
        Try
            Dim yourIPAddressObj As System.Net.IPAddress = System.Net.IPAddress.Parse(remoteIP)
            Dim BytesMac(5) As Byte
            Dim BytesIp() As Byte = yourIPAddressObj.GetAddressBytes
            Dim dstIP As Int32 = System.BitConverter.ToInt32(BytesIp, 0)
            Dim MacLen As Int32 = BytesMac.Length
            Dim OK As Int32 = SendARP(BitConverter.ToInt32(yourIPAddressObj.GetAddressBytes, 0), 0, BytesMac, MacLen)
            Dim result As String = ""
            For Each octet As Byte In BytesMac
                If result <> "" Then result &= ":"
                result &= octet.ToString("X2")
            Next
            Return result
        Catch ex As Exception
            If isDebug Then debugMessage("Exception in getMacAddress: " & ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns an empty attributes value when no interface qualifies or there is no WLAN
    ''' client, so profileName is then Nothing. If several qualify, the last one wins.
    ''' </summary>
    Private Function getCurrentWirelessConnection() As Wlan.WlanConnectionAttributes
        Dim result As New Wlan.WlanConnectionAttributes
        If wifi Is Nothing Then Return result
        For Each wlanIface As WlanClient.WlanInterface In wifi.Interfaces
            If wlanIface.InterfaceState = 1 Then
                Try
                    Dim testResult As Wlan.WlanConnectionAttributes = wlanIface.CurrentConnection
                    If testResult.isState = 1 Then result = testResult
                Catch ex As Exception
                    If isDebug Then debugMessage("Exception in getCurrentWirelessConnection: " & ex.Message)
                End Try
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Result item for ScanWirelessForNetworks. Its properties are read-only from outside, while
    ''' the Protected Friend fields let code in this assembly fill them.
    ''' </summary>
    Public Class WirelessAccessPoint
        Public Enum wirelessNetworkType
            Infrastructure
            AdHoc
            Any
        End Enum

        Protected Friend _SSID As String

        Public ReadOnly Property SSID() As String
            Get
                Return _SSID
            End Get
        End Property

        Protected Friend _signalQuality As String

        Public ReadOnly Property SignalQuality() As String
            Get
                Return _signalQuality
            End Get
        End Property

        Protected Friend _isSecure As Boolean

        Public ReadOnly Property IsSecure() As Boolean
            Get
                Return _isSecure
            End Get
        End Property

        Protected Friend _authentication As String

        Public ReadOnly Property Authentication() As String
            Get
                Return _authentication
            End Get
        End Property

        Protected Friend _type As wirelessNetworkType

        Public ReadOnly Property Type() As wirelessNetworkType
            Get
                Return _type
            End Get
        End Property

        Protected Friend _isConnected As Boolean

        Public ReadOnly Property IsConnected() As Boolean
            Get
                Return _isConnected
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Rebuilds WirelessNetworks as a new Collection keyed by SSID, so a caller holding the old
    ''' reference keeps the previous list. With no WLAN client it returns and leaves the existing
    ''' collection unchanged.
    ''' </summary>
    Public Sub ScanWirelessForNetworks()
        If wifi Is Nothing Then Exit Sub

        Try
            _wirelessNetworks = Nothing
            _wirelessNetworks = New Collection
            ' Profile name of the current connection; when it is Nothing or "", no listed network
            ' is marked connected.
            Dim currentConnectedSSID As String = getCurrentWirelessConnection().profileName
            For Each wlanIface As WlanClient.WlanInterface In wifi.Interfaces
                ' Ad hoc profiles are included. With several interfaces, an SSID already in the
                ' collection is ignored, so the first entry seen for it wins.
                Dim networks As Wlan.WlanAvailableNetwork() = wlanIface.GetAvailableNetworkList(Wlan.WlanGetAvailableNetworkFlags.IncludeAllAdhocProfiles)
                For Each network As Wlan.WlanAvailableNetwork In networks
                    Dim wName() As Byte = network.dot11Ssid.SSID
                    ' The SSID bytes are decoded as UTF-8 using only SSIDLength bytes of the fixed
                    ' buffer. Empty names are skipped because they cannot serve as a collection
                    ' key.
                    Dim SSID As String = System.Text.Encoding.UTF8.GetString(wName, 0, network.dot11Ssid.SSIDLength)
                    If SSID = "" Then Continue For
                    If Not _wirelessNetworks.Contains(SSID) Then
                        Dim wanp As New WirelessAccessPoint
                        ' The item is added before its fields are set; the collection holds the
                        ' reference, so the assignments below still show in the stored item.
                        _wirelessNetworks.Add(wanp, SSID)
                        wanp._SSID = SSID
                        ' Stored as text with a percent sign, e.g. a quality of 62 becomes "62%".
                        wanp._signalQuality = network.wlanSignalQuality.ToString & "%"
                        Dim auth As String = network.dot11DefaultAuthAlgorithm.ToString
                        ' Unsecured networks report "N/A" instead of the default authentication
                        ' algorithm name.
                        If network.securityEnabled = True Then
                            wanp._isSecure = True
                            wanp._authentication = auth
                        Else
                            wanp._isSecure = False
                            wanp._authentication = "N/A"
                        End If
                        ' Infrastructure and Independent BSS types map to Infrastructure and
                        ' AdHoc; any other value becomes Any.
                        Select Case network.dot11BssType
                            Case Wlan.Dot11BssType.Infrastructure
                                wanp._type = WirelessAccessPoint.wirelessNetworkType.Infrastructure
                            Case Wlan.Dot11BssType.Independent
                                wanp._type = WirelessAccessPoint.wirelessNetworkType.AdHoc
                            Case Else
                                wanp._type = WirelessAccessPoint.wirelessNetworkType.Any
                        End Select
                        If currentConnectedSSID Is Nothing Then
                            wanp._isConnected = False
                        ElseIf currentConnectedSSID = "" Then
                            wanp._isConnected = False
                        Else
                            ' Compares the network's profile name, not the decoded SSID, with the
                            ' connected profile name.
                            If network.profileName = currentConnectedSSID Then
                                wanp._isConnected = True
                            Else
                                wanp._isConnected = False
                            End If
                        End If
                    End If
                Next network
            Next wlanIface
        Catch ex As Exception
            ' An exception ends the scan, leaving whatever entries were added up to that point.
            If isDebug Then debugMessage("Exception in ScanWirelessForNetworks: " & ex.Message)
        End Try
    End Sub

    Private _wirelessNetworks As New Collection
    Public ReadOnly Property WirelessNetworks() As Collection
        Get
            Return _wirelessNetworks
        End Get
    End Property

    Public Sub ConfigureRouter()
        ' http://192.168.1.1/
        Try
            Process.Start("http://" & _gatewayIPAddress)
        Catch ex As Exception
            If isDebug Then debugMessage("Exception in ConfigureRouter: " & ex.Message)
        End Try
    End Sub

    Public Enum testUrlStatus
        Success
        InvalidURL
        Failure
    End Enum

    Public Function TestUrl(ByVal url As String) As testUrlStatus
        If Not url.ToLower.StartsWith("http") Then url = "http://" & url
        Dim request As Net.HttpWebRequest = Nothing
        Try
            request = WebRequest.Create(url)
        Catch ex As Exception
            If isDebug Then debugMessage("Exception in TestUrl: " & ex.Message)
            Return testUrlStatus.InvalidURL
        End Try
        Dim response As HttpWebResponse = Nothing
        Try
            response = request.GetResponse
        Catch ex As Exception
            If isDebug Then debugMessage("Exception in TestUrl while getting response: " & ex.Message)
        End Try
        If response Is Nothing Then Return testUrlStatus.Failure
        If response.StatusCode = HttpStatusCode.OK Then response.Close() : Return testUrlStatus.Success
        response.Close()
        Return testUrlStatus.Failure
    End Function

    ''' <summary>
    ''' Calls the WMI static methods of Win32_NetworkAdapterConfiguration through late binding.
    ''' Leases on all adapters are released first and then renewed, so connectivity drops between
    ''' the two calls.
    ''' </summary>
    Public Sub DHCPRenew()
        Try
            Dim wmi As Object
            wmi = GetObject("winmgmts:Win32_NetworkAdapterConfiguration")
            wmi.ReleaseDHCPLeaseAll()
            wmi.RenewDHCPLeaseAll()
        Catch ex As Exception
            If isDebug Then debugMessage("Exception in DHCPRenew: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' When the Help and Support Center executable exists under the system root, opens the firewall
    ''' topic there, minimized with focus. Otherwise it shows a topic through the HelpPane COM
    ''' class.
    ''' </summary>
    Public Sub HelpOnFirewall()
        Dim helpctrPath As String = Environment.ExpandEnvironmentVariables("%systemroot%\PCHealth\HelpCtr\Binaries\HelpCtr.exe")
        If IO.File.Exists(helpctrPath) Then
            Try
                Shell(helpctrPath & " /url ""hcp://services/subsite?node=TopLevelBucket_2/Networking_and_the_Web/Networking/Internet_Connections/Internet_Connection_Firewall""", AppWinStyle.MinimizedFocus)
            Catch ex As Exception
                If isDebug Then debugMessage("Exception in HelpOnFirewall: " & ex.Message)
            End Try
        Else
            Try
                Dim HxHelpPane1 As New HelpPane.HxHelpPaneClass
                HxHelpPane1.DisplayTask("mshelp://Windows/?id=2140d623-08b5-4356-bb9a-4438a04296ce")
            Catch ex As Exception
                If isDebug Then debugMessage("Exception in HelpOnFirewall: " & ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Launches the first diagnostics executable. If Shell throws, for example because the file is
    ''' missing, it falls back to the rundll32 network diagnostics entry point, and only that
    ''' fallback's failure is logged.
    ''' </summary>
    Public Sub WindowsDiag()
        Try
            Shell(Environment.ExpandEnvironmentVariables("%systemroot%\Network Diagnostic\xpnetdiag.exe"), AppWinStyle.NormalFocus)
        Catch ex As Exception
            Try
                Shell(Environment.ExpandEnvironmentVariables("%systemroot%\system32\rundll32.exe ndfapi,NdfRunDllDiagnoseIncident"), AppWinStyle.NormalFocus)
            Catch ex2 As Exception
                If isDebug Then debugMessage("Exception in WindowsDiag: " & ex2.Message)
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' The debug flag is read before the first log line is written. Creating the WLAN client and
    ''' creating Computer are caught separately, so one failing does not stop the other.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()


        'Allows turning on debug logging without recompiling.
        Try
            Dim k As Microsoft.Win32.RegistryKey
            k = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Microsoft\Assistance\Client\1.0\Namespaces\OEM", False)
            If Not k Is Nothing Then
                ' The registry string is converted to Boolean, so "True" in any case turns logging
                ' on. A missing key or value keeps it off, and an unconvertible value throws into
                ' the empty Catch.
                isDebug = k.GetValue("debug", "False")
            End If
        Catch ex As Exception

        End Try

        If isDebug Then debugMessage("============Begin HPNetworkCheck v" & Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString & "============")


        Try
            wifi = New WlanClient
        Catch ex As Exception
            If isDebug Then debugMessage("Exception instantiating WlanClient: " & ex.Message)
        End Try

        Try
            mycomputer = New Microsoft.VisualBasic.Devices.Computer
            ' Lets status refresh without runScan. If creating Computer fails, mycomputer stays
            ' Nothing and runScan's use of it throws inside runScan's own Try.
            AddHandler mycomputer.Network.NetworkAvailabilityChanged, AddressOf MyComputerNetwork_NetworkAvailabilityChanged
        Catch ex As Exception
            If isDebug Then debugMessage("Exception instantiating Computer: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Purpose of this subroutine is to log a message for debug purposes. If the popup flag is set then we'll also use msgbox.
    ''' In either case we'll write the message to a log file.
    ''' </summary>
    ''' <param name="msg">The msg.</param>
    ''' <param name="Popup">The popup.</param>
    Private Sub debugMessage(ByVal msg As String, Optional ByVal popup As Boolean = False)
        ' Checked again here, so the callers' own isDebug checks only avoid building the message
        ' text.
        If isDebug = False Then Exit Sub

        If popup = True Then
            MsgBox(msg, MsgBoxStyle.Exclamation)
        End If

        If logFile Is Nothing Then
            Try
                Dim logFolder As String = appDataFolder & "\logs"
                If System.IO.Directory.Exists(logFolder) = False Then
                    System.IO.Directory.CreateDirectory(logFolder)
                End If
                logFile = New IO.StreamWriter(logFolder & "\HPNetworkCheck.log", True)
            Catch ex As Exception
                Exit Sub 'Most likely access denied. we cannot log.
            End Try
        End If

        ' Each line is prefixed with the current time, and the file is closed at once, so each
        ' message reaches disk and the file is not held open between messages.
        logFile.WriteLine(Now & ": " & msg)
        logFile.Close()
        logFile = Nothing

    End Sub

End Class
