Imports System.Xml
Imports Microsoft.Win32
Imports CommonUtils

Public Class CommonUtilsTests

    <Fact>
    Public Sub GetINIValueReadsTheTextAfterTheKeyUpToTheLineEnd()
        Dim file As String = Path.GetTempFileName()
        IO.File.WriteAllText(file, "[RS]" & vbCrLf & "URL=http://x/y" & vbCrLf & "Name=z" & vbCrLf)
        Try
            ' getINIValue matches the key without regard to case, so "url=" finds "URL=". A
            ' missing key and a missing file both give an empty string.
            Assert.Equal("http://x/y", INIUtils.getINIValue(file, "url="))
            Assert.Equal("", INIUtils.getINIValue(file, "Missing="))
            Assert.Equal("", INIUtils.getINIValue(file & ".none", "URL="))
            ' The file is rewritten so that the last line has no line break after it. That line
            ' must still be read to its end.
            IO.File.WriteAllText(file, "[RS]" & vbCrLf & "Name=z") ' no line break after the last line
            Assert.Equal("z", INIUtils.getINIValue(file, "Name="))
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub GetRSFileTakesTheDefaultUsersValueElseTheFixedPath()
        Const keyName As String = ".DEFAULT\Software\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders\IXVEVO\WelleLio"
        ' Passing False lets the delete succeed when the key is absent, so GetRSFile starts
        ' without the value and returns its fixed path. The value is written afterwards and
        ' removed in Finally, so the next run starts from the same state.
        Registry.Users.DeleteSubKeyTree(keyName, False)
        Assert.Equal("c:\system.sav\utl\RStonePost.ini", INIUtils.GetRSFile())
        Using key As RegistryKey = Registry.Users.CreateSubKey(keyName)
            key.SetValue("RStonePost", "/sb/RStonePost.ini")
        End Using
        Try
            Assert.Equal("/sb/RStonePost.ini", INIUtils.GetRSFile())
        Finally
            Registry.Users.DeleteSubKeyTree(keyName, False)
        End Try
    End Sub

    <Fact>
    Public Sub AddNodeAndAttributeBuildTheDocument()
        Dim doc As New XmlDocument()
        Dim root As XmlNode = XmlUtils.addNode(doc, "root")
        ' Given a parent, addNode appends the new element under it. The call above had no parent
        ' and produced the document's root.
        Dim child As XmlNode = XmlUtils.addNode(doc, "child", "text", root)
        XmlUtils.addAttribute(doc, "id", "7", child)
        Assert.Equal("<root><child id=""7"">text</child></root>", doc.OuterXml)
    End Sub

End Class
