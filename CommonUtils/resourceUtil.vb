Imports System.IO
Imports System.Reflection


Public Class ResourceUtil

    Public Shared entry_assembly As System.Reflection.Assembly = System.Reflection.Assembly.GetEntryAssembly

    'Saving off the embedded resource stream data to the specified saveFile
    Public Shared Sub SaveEmbeddedResource(ByVal saveFile As String, Optional ByVal internalResourceFile As String = "")

        'Default internal resource file name if not explicitly provided
        If internalResourceFile = "" Then
            ' Without an explicit name, the resource is named after the file part of saveFile,
            ' e.g. "c:\tmp\a.dll" gives "a.dll". A path with no backslash is used whole.
            internalResourceFile = saveFile.Substring(saveFile.LastIndexOf("\") + 1)
        End If

        'Supply namespace separator to internalResourceFile
        internalResourceFile = "." + internalResourceFile

        Dim objStreamReader As Stream
        Dim saveFileInfo As FileInfo
        Dim fileWriter As FileStream
        Dim dataLengthToRead As Integer
        Dim dataBuffer As Byte()
        Dim startIndex As Integer
        Dim streamLength As Integer
        Dim bytesRead As Integer

        'Get file info for the output file
        saveFileInfo = New FileInfo(saveFile)
        'Create quick disk-based file stream for writing out the prequisite dll
        fileWriter = saveFileInfo.Create
        ' Manifest names are assembly name plus "." plus file name, e.g. "Setup.a.dll" for an
        ' entry assembly named Setup.
        objStreamReader = entry_assembly.GetManifestResourceStream(entry_assembly.GetName.Name + internalResourceFile)
        ' No such resource: the output file is released before the read below fails.
        If objStreamReader Is Nothing Then fileWriter.Close()
        'Set the min. chunk to be read from disk as 4,096
        dataLengthToRead = 4096
        dataBuffer = New Byte(dataLengthToRead) {}
        streamLength = objStreamReader.Length
        bytesRead = 0

        'Start reading streamed data from disk location, and writing it to the output stream
        For startIndex = 0 To objStreamReader.Length - 1
            fileWriter.WriteByte(objStreamReader.ReadByte)
        Next

        fileWriter.Close()
        objStreamReader.Close()
    End Sub

    Private Shared Function getRegsvrStartInfo() As ProcessStartInfo

        Dim regsvrExeFile As String = Environ("windir") & "\system32\regsvr32.exe"

        ' A 64-bit process (AMD64 or IA64) calls the 32-bit regsvr32 under SysWOW64.
        If Environ("PROCESSOR_ARCHITECTURE").Contains("64") Then
            regsvrExeFile = Environ("windir") & "\syswow64\regsvr32.exe"
        End If

        Dim regsvrStartInfo As ProcessStartInfo = New ProcessStartInfo(regsvrExeFile)
        ' Hidden window, so registration shows nothing to the user during setup.
        regsvrStartInfo.WindowStyle = ProcessWindowStyle.Hidden

        Return regsvrStartInfo

    End Function

    Public Shared Sub RegisterDLL(ByVal dllFile As String)
        Console.Out.Write("Registering " + dllFile + "...")
        Dim regsvrStartInfo As ProcessStartInfo = getRegsvrStartInfo()
        ' /s suppresses regsvr32's message box, which would otherwise block the hidden process.
        ' Quotes keep paths with spaces as one argument.
        regsvrStartInfo.Arguments = "/s """ + dllFile + """"

        Dim regsvrProcess As Process = Process.Start(regsvrStartInfo)
        ' Block until regsvr32 ends, so callers only go on once registration has finished.
        regsvrProcess.WaitForExit()
        Threading.Thread.Sleep(500)
        Console.Out.WriteLine("Done.")
    End Sub

    Public Shared Sub UnRegisterDLL(ByVal dllFile As String)
        Console.Out.Write("Unregistering " + dllFile + "...")
        Dim regsvrStartInfo As ProcessStartInfo = getRegsvrStartInfo()
        ' /u unregisters the library, and /s keeps it silent.
        regsvrStartInfo.Arguments = "/u /s """ + dllFile + """"

        Dim regsvrProcess As Process = Process.Start(regsvrStartInfo)
        regsvrProcess.WaitForExit()
        Threading.Thread.Sleep(500)
        Console.Out.WriteLine("Done.")
    End Sub

    Public Shared Function ModifyStringResource(ByVal resourceUpdaterDLL As String, ByVal resourceDLL As String, ByVal resourceId As Integer, ByVal resourceValue As String, ByVal LCID As Integer) As Boolean

        ' Late-bound COM object created by ProgID, so the component must already be registered.
        Dim resourceUpdater As Object = CreateObject("resourceUpdater.resourceManager")

        ModifyStringResource = resourceUpdater.StringResourceModify(resourceDLL, resourceId, resourceValue, LCID)

    End Function


End Class
