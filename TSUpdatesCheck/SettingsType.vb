' Loads notification settings from one registry path under both the machine-wide and the per-user
' hive, with the per-user value taking precedence for Enabled, and writes per-user values back.
' The constructor opens both keys read-only and keeps them in protected fields, so derived classes
' can read more values from them. saveSettings later replaces the per-user key with a writable
' one. Failures are never thrown to the caller: each message is appended to errStr, which
' hasErrors tests and errors hands out once.
Imports Microsoft.Win32

Public Class SettingsType
    Public Enabled As Boolean = True
    Public appId As String = ""
    Public simulateNotification As Boolean = False
    Public messagePriority As String = "Medium"
    Public context As String = ""

    Private regKeyPath As String = ""

    Protected errStr As String = ""
    Protected settingsKeyLM As RegistryKey = Nothing
    Protected settingsKeyCU As RegistryKey = Nothing

    'need a read only property for accessing the regKeyPath
    Public ReadOnly Property SettingsRegPath() As String
        Get
            Return regKeyPath
        End Get
    End Property
    Public ReadOnly Property hasErrors() As Boolean
        Get
            ' Any recorded error text, even a single message, keeps this True until errors is
            ' read.
            If errStr = "" Then
                Return False
            End If
            Return True
        End Get
    End Property
    Public ReadOnly Property errors() As String
        Get
            ' Reading clears the stored text, so a second read returns an empty string and
            ' hasErrors turns False.
            Dim retStr = errStr
            errStr = ""
            Return retStr
        End Get
    End Property

    Public Sub New(ByVal regKey As String)
        '   set up keys and default values
        regKeyPath = regKey                     'the base of the settings path

        Try
            settingsKeyLM = Registry.LocalMachine.OpenSubKey(regKeyPath, False)
        Catch ex As Exception
            errStr &= "error getting LM settingsKey to read: " & ex.Message
        End Try
        Try
            settingsKeyCU = Registry.CurrentUser.OpenSubKey(regKeyPath, False)
        Catch ex As Exception
            errStr &= "error getting CU settingsKey to read: " & ex.Message
        End Try

        Try
            'Get updateopt-in from the LM if present
            If settingsKeyLM IsNot Nothing Then
                ' A missing value falls back to the field's current value, so the read order sets
                ' precedence: field default, then LM, then CU. For example, LM Enabled of 0 and no
                ' CU value leaves False.
                Enabled = CBool(settingsKeyLM.GetValue("Enabled", Enabled))
                simulateNotification = CBool(settingsKeyLM.GetValue("simulateNotification", simulateNotification))
            End If
            If settingsKeyCU IsNot Nothing Then
                Enabled = CBool(settingsKeyCU.GetValue("Enabled", Enabled))
            End If
        Catch ex As Exception
            errStr &= "error getting settings values from registry: " & ex.Message
        End Try

    End Sub
    Public Function saveSettings() As Boolean
        Try
            If settingsKeyCU IsNot Nothing Then settingsKeyCU.Close()
            ' The key opened by the constructor is read-only and cannot be written, so it is
            ' closed and reopened with write access. A Nothing result means the user key does not
            ' exist yet.
            settingsKeyCU = Registry.CurrentUser.OpenSubKey(regKeyPath, True)
        Catch ex As Exception
            errStr &= "error getting settingsKey to write: " & ex.Message
        End Try

        Try
            If settingsKeyCU Is Nothing Then
                settingsKeyCU = Registry.CurrentUser.CreateSubKey(regKeyPath)
            End If

            If settingsKeyCU IsNot Nothing Then
                settingsKeyCU.SetValue("Enabled", Enabled)
            End If
        Catch ex As Exception
            errStr &= "error saving settings values into registry: " & ex.Message
            ' Only failures in this block return False. An error while reopening the key above is
            ' only recorded, and the method carries on.
            Return False
        End Try

        Return True
    End Function
End Class
