Imports System.IO

Imports Microsoft.Win32

Public Class INIUtils

    Public Shared Function getINIValue(ByVal RSFile As String, ByVal searchStr As String) As String

        Dim returnValue As String = ""

        Try

            If File.Exists(RSFile) Then
                'helper stream object that will be used for reading the RStonePost.ini ini file. Dispose ASAP

                Dim rsStream As New StreamReader(RSFile)
                Dim rsContent As String = rsStream.ReadToEnd()
                rsStream.Close()

                Dim rsContentLower As String = rsContent.ToLower()
                Dim urlValLoc As Integer = rsContentLower.IndexOf(searchStr.ToLower())

                ' The search is case-insensitive.
                If urlValLoc >= 0 Then
                    Dim EOL As Integer = rsContent.IndexOfAny(vbCrLf.ToCharArray(), urlValLoc)
                    If EOL < 0 Then EOL = rsContent.Length
                    If EOL > 0 Then
                        ' The value is the text after searchStr up to the line end, e.g. "URL=" on
                        ' "URL=abc" gives "abc"; a last line with no line break runs to the end.
                        returnValue = rsContent.Substring(urlValLoc + searchStr.Length, EOL - urlValLoc - searchStr.Length)
                    End If
                End If
            End If

        Catch ex As Exception

            'we do not handle any exceptions. We simply get back to the caller with an empty value. Design decision

        End Try

        Return returnValue

    End Function

    Public Shared Function GetRSFile() As String

        Dim returnValue As String = ""

        Dim RSKey As RegistryKey = Registry.Users.OpenSubKey(".DEFAULT\Software\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders\IXVEVO\WelleLio", False)

        If RSKey Is Nothing Then
        Else
            returnValue = RSKey.GetValue("RStonePost", "")
        End If

        ' If the key or value is missing, use the fixed default path.
        If returnValue = "" Then
            returnValue = "c:\system.sav\utl\RStonePost.ini"
        End If

        Return returnValue

    End Function

End Class
