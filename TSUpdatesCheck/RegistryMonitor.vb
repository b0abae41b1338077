Imports System.Threading
Imports Microsoft.Win32

''' <summary>
''' Watches one registry key and raises RegChanged, on its own thread, when the key's values change.
''' The key is read every half second and closed again each time, so a change made by another
''' process is seen (an open key keeps the values it first read). The key may not exist yet.
''' </summary>
Public Class RegistryMonitor

    Public Event RegChanged As EventHandler

    Private ReadOnly hive As RegistryHive
    Private ReadOnly subKey As String
    Private monitorThread As Thread
    Private ReadOnly stopEvent As New ManualResetEvent(False)

    ''' <summary>What counts as a change; only value changes are watched here.</summary>
    Public Property RegChangeNotifyFilter As RegChangeNotifyFilter = RegChangeNotifyFilter.Value

    Public Sub New(ByVal registryHive As RegistryHive, ByVal subKey As String)
        hive = registryHive
        Me.subKey = subKey.TrimEnd("\"c)
    End Sub

    Public Sub Start()
        If monitorThread IsNot Nothing Then Exit Sub
        stopEvent.Reset()
        monitorThread = New Thread(AddressOf Monitor)
        monitorThread.IsBackground = True
        monitorThread.Start()
    End Sub

    Public Sub [Stop]()
        If monitorThread Is Nothing Then Exit Sub
        stopEvent.Set()
        monitorThread.Join()
        monitorThread = Nothing
    End Sub

    Private Sub Monitor()
        Dim last As String = Snapshot()
        Do Until stopEvent.WaitOne(500)
            Dim current As String = Snapshot()
            If current <> last Then
                last = current
                RaiseEvent RegChanged(Me, EventArgs.Empty)
            End If
        Loop
    End Sub

    ''' <summary>The key's value names and values as one text, "" when the key is missing.</summary>
    Private Function Snapshot() As String
        Dim text As New System.Text.StringBuilder()
        Try
            Using baseKey As RegistryKey = RegistryKey.OpenBaseKey(hive, RegistryView.Default)
                Using key As RegistryKey = baseKey.OpenSubKey(subKey, False)
                    If key Is Nothing Then Return ""
                    For Each name As String In key.GetValueNames()
                        text.Append(name).Append("=").Append(CStr(key.GetValue(name))).Append(vbLf)
                    Next
                End Using
            End Using
        Catch ex As Exception
        End Try
        Return text.ToString()
    End Function

End Class
