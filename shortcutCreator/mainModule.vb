Imports System.Runtime.InteropServices
Imports CommonUtils

Public Module mainModule
    Private Declare Unicode Function SHSetLocalizedName Lib "shell32.dll" (ByVal whoPath As String, ByVal whoContainsTranslationPath As String, ByVal code As Integer) As IntPtr
    Private Declare Unicode Function SHRemoveLocalizedName Lib "shell32.dll" (ByVal whoPath As String) As IntPtr
    Public Sub main()

        ' The exit code starts at failure, so an early return, a caught exception or a nonzero
        ' result all exit with 1. Only a zero result from SHSetLocalizedName sets 0.
        Environment.ExitCode = 1

        ' The tool needs the language XML path, the target DLL path and the shortcut or folder
        ' path. A fourth argument overrides the resource ID.
        If My.Application.CommandLineArgs.Count < 3 Then
            Return
        End If

        'this method assumes resourceUpdater.dll is in the same folder as shortcutCreator.exe
        Dim resupdaterDLL = IO.Path.GetDirectoryName(ResourceUtil.entry_assembly.Location) & "\resourceUpdater.dll"
        ResourceUtil.RegisterDLL(resupdaterDLL)

        Try
            Console.Out.WriteLine("CommandLineArgs count: " & My.Application.CommandLineArgs.Count.ToString)
            Dim resXML As String = My.Application.CommandLineArgs.Item(0) 'the full path to the language file (ie d:\resourceXML.xml)
            Console.Out.WriteLine("resXML: " & resXML)
            Dim resDLL As String = My.Application.CommandLineArgs.Item(1) 'the full path to the DLL to be loaded with the resources (ie c:\windows\eDocsResources.dll)
            Console.Out.WriteLine("resDLL: " & resDLL)
            Dim shortcutOrFolder As String = My.Application.CommandLineArgs.Item(2) 'the namedshortcut or folder path attempting to be localized (ie c:\test\myshortcut.lnk)
            Console.Out.WriteLine("shortcutOrFolder: " & shortcutOrFolder)
            Dim resId As String = "101" 'the resource ID to be used (defaults to 101)
            If My.Application.CommandLineArgs.Count > 3 Then
                ' The ID stays a string until CreateShortcut converts it to Integer. Non-numeric
                ' text throws there and is caught below.
                resId = My.Application.CommandLineArgs.Item(3) 'the resource ID
                Console.Out.WriteLine("resId: " & resId)
            End If
            If CreateShortcut(resupdaterDLL, resXML, resDLL, shortcutOrFolder, resId) Then Environment.ExitCode = 0
        Catch ex As Exception
            Console.Out.WriteLine("exception in main: " & ex.Message & ex.StackTrace)
        End Try

        ' This is placed after the Try so unregistration runs even when an exception was caught
        ' inside it.
        ResourceUtil.UnRegisterDLL(resupdaterDLL)
    End Sub

    Public Function CreateShortcut(ByVal resupdaterDLL As String, ByVal resourceXMLFilePath As String, ByVal resourceDLL As String, ByVal shortcutPath As String, Optional ByVal resourceId As Integer = 101) As Boolean

        Console.Out.WriteLine("Saving " & resourceDLL)
        ' This runs before the loop because each StringResourceModify call works on the file at
        ' resourceDLL.
        CommonUtils.ResourceUtil.SaveEmbeddedResource(resourceDLL, "eDocsResources.dll")

        'loop thru all resource locales and create resources from them
        Dim nativeResourceMgr As resourceUpdater.resourceManager = New resourceUpdater.resourceManagerClass
        Dim resFileFormat As ResourceFileFormat = New ResourceFileFormat(resourceXMLFilePath)
        Console.Out.WriteLine("Total language resources = " & resFileFormat.resources.Count.ToString)
        ' Every locale is written under the same resourceId and differs only by LCID. Locales that
        ' resolve to the same LCID, such as several falling back to 9, target the same entry.
        For Each res As ResourceFileFormat.locResource In resFileFormat.resources
            Console.Out.WriteLine("Creating shortcut for " & res.resLocale & " LCID=" & res.LCID.ToString & " name=" & res.resValue)
            nativeResourceMgr.StringResourceModify(resourceDLL, resourceId, res.resValue, res.LCID)
        Next

        'call shortcut setting function
        Console.Out.WriteLine("Calling SHSetLocalizedName, shortcutPath=" & shortcutPath & "; resourceDLL=" & resourceDLL & "; resourceId=" & resourceId.ToString)
        ' The result is an HRESULT and only zero counts as success, so other success codes are
        ' reported as failure.
        Dim retVal As IntPtr = SHSetLocalizedName(shortcutPath, resourceDLL, resourceId)
        Console.Out.WriteLine("SHSetLocalizedName returns " & retVal.ToString)
        Return IIf(retVal = 0, True, False)

    End Function

    Public Function DeleteShortcut(ByVal shortcutPath As String)
        Dim retVal As IntPtr = SHRemoveLocalizedName(shortcutPath)
        Return IIf(retVal = 0, True, False)
    End Function

End Module
