' Defines two settings classes, one for update alerts and one for a CPU and memory resource
' monitor. Each binds SettingsType to its own registry path, notification identity and extra
' values. Each constructor first lets the base open the machine and user keys and read Enabled. It
' then assigns its identity fields and reads its own values from those keys. Each saveSettings
' writes the base values first and adds its own only when that succeeded. A flags enumeration of
' registry change kinds is also declared.
Imports Microsoft.Win32

<Flags()> Public Enum RegChangeNotifyFilter
    ''' <summary>
    ''' The values are distinct powers of two so kinds can be combined with Or; for example, Key Or
    ''' Value gives 5.
    ''' </summary>
    Key = 1
    Attribute = 2
    Value = 4
    Security = 8
End Enum

Public Class UpdateSettings : Inherits SettingsType
    Public optInAlerted As Boolean = False
    Public lastCheck As String = ""
    Public coreContentTypeIdRangeMin As Integer = 1118
    Public coreContentTypeIdRangeMax As Integer = 1120
    Public searchTitle As String = "TouchSmart"
    Public coreUpdateTitle As String = "IXVEVO TouchSmart Application update"

    Public Sub New()
        ' The base constructor opens the keys and reads Enabled before this class's field defaults
        ' are applied. The reads below then fall back to those defaults.
        MyBase.New("Software\MellaDor\TouchSmart\UpdateAlerts\")

        '   set up default values for basic settings
        appId = "00000000-0000-0000-0000-000000000001"
        messagePriority = "High"
        context = "updates"

        Try
            If settingsKeyLM IsNot Nothing Then
                ' The content-type range and titles are read from the machine key only. A per-user
                ' value under the same name is never consulted.
                coreContentTypeIdRangeMin = CInt(settingsKeyLM.GetValue("coreContentTypeIdRangeMin", coreContentTypeIdRangeMin))
                coreContentTypeIdRangeMax = CInt(settingsKeyLM.GetValue("coreContentTypeIdRangeMax", coreContentTypeIdRangeMax))
                searchTitle = CStr(settingsKeyLM.GetValue("searchTitle", searchTitle))
                coreUpdateTitle = CStr(settingsKeyLM.GetValue("coreUpdateTitle", coreUpdateTitle))
            End If
            If settingsKeyCU IsNot Nothing Then
                ' optInAlerted and lastCheck come only from the user key, and they are the values
                ' this class writes back.
                optInAlerted = CBool(settingsKeyCU.GetValue("optInAlerted", optInAlerted))
                lastCheck = CStr(settingsKeyCU.GetValue("lastCheck", ""))
            End If
        Catch ex As Exception
            errStr &= "error getting settings values from registry: " & vbCrLf & ex.Message
        End Try
    End Sub
    ''' <summary>
    ''' Overloads hides the base method rather than overriding it, so a call through a SettingsType
    ''' reference saves only Enabled.
    ''' </summary>
    Public Overloads Function saveSettings() As Boolean
        If MyBase.saveSettings() Then
            Try
                If settingsKeyCU IsNot Nothing Then
                    ' settingsKeyCU is the writable key that the base call just opened or created.
                    settingsKeyCU.SetValue("optInAlerted", optInAlerted)
                    settingsKeyCU.SetValue("lastCheck", lastCheck)
                End If
            Catch ex As Exception
                errStr &= "error saving settings values into registry: " & ex.Message
                Return False
            End Try
        Else : Return False
        End If

        Return True
    End Function
End Class

Public Class ResMonSettings : Inherits SettingsType
    Public cpuAlertLevel As Integer = 95
    Public cpuCheckDuration As Integer = 90
    Public memoryAlertLevel As Integer = 95
    Public memoryCheckDuration As Integer = 90
    Public checkInterval As Integer = 5

    Public Sub New()
        MyBase.New("Software\MellaDor\TouchSmart\ResourceMonitor\")

        '   set up default values for basic settings
        appId = "00000000-0000-0000-0000-000000000002"
        context = "resource"
        messagePriority = "Medium"

        Try
            'NOT USING OPTIN
            If settingsKeyLM IsNot Nothing Then
                ' Each value is read from LM and then from CU, so a user value beats a machine
                ' one. LM cpuAlertLevel 90 with CU 80 gives 80; with no CU value it gives 90.
                memoryAlertLevel = CInt(settingsKeyLM.GetValue("memoryAlertLevel", memoryAlertLevel))
                memoryCheckDuration = CInt(settingsKeyLM.GetValue("memoryCheckDuration", memoryCheckDuration))
                cpuAlertLevel = CInt(settingsKeyLM.GetValue("cpuAlertLevel", cpuAlertLevel))
                cpuCheckDuration = CInt(settingsKeyLM.GetValue("cpuCheckDuration", cpuCheckDuration))
                checkInterval = CInt(settingsKeyLM.GetValue("checkInterval", checkInterval))
            End If
            If settingsKeyCU IsNot Nothing Then
                memoryAlertLevel = CInt(settingsKeyCU.GetValue("memoryAlertLevel", memoryAlertLevel))
                memoryCheckDuration = CInt(settingsKeyCU.GetValue("memoryCheckDuration", memoryCheckDuration))
                cpuAlertLevel = CInt(settingsKeyCU.GetValue("cpuAlertLevel", cpuAlertLevel))
                cpuCheckDuration = CInt(settingsKeyCU.GetValue("cpuCheckDuration", cpuCheckDuration))
                checkInterval = CInt(settingsKeyCU.GetValue("checkInterval", checkInterval))
            End If
        Catch ex As Exception
            errStr &= "error getting settings values from registry: " & ex.Message
        End Try
        ' Closed once read, so that settings made later by another process are read afresh.
        If settingsKeyLM IsNot Nothing Then settingsKeyLM.Close()
        If settingsKeyCU IsNot Nothing Then settingsKeyCU.Close()
    End Sub
    Public Overloads Function saveSettings() As Boolean
        ' This works even though the constructor closed both keys, because the base call reopens
        ' settingsKeyCU with write access before these writes.
        If MyBase.saveSettings() Then
            Try
                If settingsKeyCU IsNot Nothing Then
                    ' The monitor values are written per-user only. A save therefore copies the
                    ' current values, including any that came from the machine key, into the user
                    ' key, where they take precedence on the next load.
                    settingsKeyCU.SetValue("memoryAlertLevel", memoryAlertLevel)
                    settingsKeyCU.SetValue("memoryCheckDuration", memoryCheckDuration)
                    settingsKeyCU.SetValue("cpuAlertLevel", cpuAlertLevel)
                    settingsKeyCU.SetValue("cpuCheckDuration", cpuCheckDuration)
                    settingsKeyCU.SetValue("checkInterval", checkInterval)
                End If
            Catch ex As Exception
                errStr &= "error saving settings values into registry: " & ex.Message
                Return False
            End Try
        Else : Return False
        End If

        Return True
    End Function
End Class
