Imports System.Linq
Imports shortcutCreator

''' <summary>016 shortcutCreator with 001 CommonUtils: localizing a shortcut's name.</summary>
Public Class ShortcutCreatorTests

    <Fact>
    Public Sub LocalizesAShortcutName()
        Using sb As New Sandbox()
            sb.Write("lang/locres.xml", "<root><en-us><appName>Electronic Documents</appName></en-us><fr-fr><appName>Documents électroniques</appName></fr-fr><de><appName>Elektronische Dokumente</appName></de></root>")
            sb.Write("sc/eDocs.lnk", "")
            Dim dll As String = sb.Write("out/eDocsResources.dll", New String("x"c, 500)) ' a longer old file
            Dim output As String = Nothing

            Assert.True(sb.Run(output, "shortcutCreator.exe", WindowsPath(sb, "lang/locres.xml"), WindowsPath(sb, "out/eDocsResources.dll"), WindowsPath(sb, "sc/eDocs.lnk"), "102") = 0, output)

            Assert.Contains("Creating shortcut for en-US LCID=1033", output)
            Assert.Contains("Creating shortcut for fr-FR LCID=1036 name=Documents électroniques", output) ' printed as written, also where the shell's locale is C
            Assert.Contains("Creating shortcut for de-DE LCID=1031", output)
            Assert.Equal(New String() {"102" & vbTab & "1033" & vbTab & "Electronic Documents", "102" & vbTab & "1036" & vbTab & "Documents électroniques", "102" & vbTab & "1031" & vbTab & "Elektronische Dokumente"},
                         IO.File.ReadAllLines(dll & ".strings"))
            Assert.Equal(64, New FileInfo(dll).Length) ' the template, without the old file's tail
            Assert.Contains("eDocs.lnk=@" & WindowsPath(sb, "out/eDocsResources.dll") & ",-102", IO.File.ReadAllText(sb("sc/desktop.ini")))
            Dim calls As String() = sb.Calls.Split(New Char() {vbLf(0)}, StringSplitOptions.RemoveEmptyEntries)
            Assert.StartsWith("regsvr32.exe /s ", calls(0))
            Assert.StartsWith("regsvr32.exe /u /s ", calls(1))
            Assert.EndsWith("resourceUpdater.dll", calls(1))
        End Using
    End Sub

    <Fact>
    Public Sub TooFewArgumentsExitWithOne()
        Using sb As New Sandbox()
            Dim output As String = Nothing
            Assert.Equal(1, sb.Run(output, "shortcutCreator.exe", "a.xml", "b.dll"))
            Assert.Equal("", sb.Calls)
        End Using
    End Sub

    ''' <summary>A sandbox file's path as on Windows; only the test's own folders are split by "\", so where the sandbox lies cannot give a locale.</summary>
    Private Shared Function WindowsPath(sb As Sandbox, relative As String) As String
        Return sb.Dir & "\" & relative.Replace("/", "\")
    End Function

    Private Shared Function Read(sb As Sandbox, relative As String, text As String) As ResourceFileFormat
        sb.Write(relative, text)
        Return New ResourceFileFormat(WindowsPath(sb, relative))
    End Function

    Private Shared Function Entries(f As ResourceFileFormat) As String()
        Return f.resources.Select(Function(r) r.resName & "|" & r.resLocale & "|" & r.LCID & "|" & r.resValue).ToArray()
    End Function

    <Fact>
    Public Sub ReadsEachLayoutWithItsLocaleRules()
        Using sb As New Sandbox()
            ' ResourceXML: the locale comes from a folder of the path
            Dim f As ResourceFileFormat = Read(sb, "fr-fr/res.xml", "<root><resource><name>appName</name><value>Bonjour</value></resource></root>")
            Assert.Equal(ResourceFileFormat.fileFormatType.ResourceXML, f.type)
            Assert.Equal({"appName|fr-FR|1036|Bonjour"}, Entries(f))

            ' LocaleResXML with one locale: the file name gives the locale
            f = Read(sb, "lang/de.xml", "<root><en-us><appName>Hallo</appName></en-us></root>")
            Assert.Equal(ResourceFileFormat.fileFormatType.LocaleResXML, f.type)
            Assert.Equal({"appName|de-DE|1031|Hallo"}, Entries(f))

            ' ResLocaleXML with several locales: each child names its own
            f = Read(sb, "lang/names.xml", "<root><appName><ja><![CDATA[x]]></ja><it-it>Ciao</it-it></appName></root>")
            Assert.Equal(ResourceFileFormat.fileFormatType.ResLocaleXML, f.type)
            Assert.Equal({"appName|ja-JP|1041|x", "appName|it-IT|1040|Ciao"}, Entries(f))

            ' LocaleXAML: the _xx suffix of the file name gives the locale
            f = Read(sb, "lang/strings_nl.xaml", "<ResourceDictionary xmlns:x=""http://schemas.microsoft.com/winfx/2006/xaml""><String x:Key=""appName"">Hallo NL</String></ResourceDictionary>")
            Assert.Equal(ResourceFileFormat.fileFormatType.LocaleXAML, f.type)
            Assert.Equal({"appName|nl-NL|1043|Hallo NL"}, Entries(f))
            f = Read(sb, "lang/strings_sv.xaml", "<ResourceDictionary xmlns:x=""http://schemas.microsoft.com/winfx/2006/xaml""><!-- names --><String x:Key=""appName"">Hej</String></ResourceDictionary>")
            Assert.Equal({"appName|sv-SE|1053|Hej"}, Entries(f))
            f = Read(sb, "lang/name_da.xaml", "<String x:Key=""appName"" xmlns:x=""http://schemas.microsoft.com/winfx/2006/xaml"">Hej DA</String>") ' the keyed root holding the text
            Assert.Equal({"appName|da-DK|1030|Hej DA"}, Entries(f))

            ' TSRegXML: each entry's Key is its LCID, an unknown one falls back; with no locale in the path, English is assumed
            f = Read(sb, "lang/tsreg.xml", "<AppManagementSetting><AppDataSource ApplicationName=""TS""><LocalizedDisplayNames><Entries><Entry Key=""1033"" Value=""TS Docs"" /><Entry Key=""9999"" Value=""TS ?"" /><Entry Key=""1036"" Value=""TS Documents"" /></Entries></LocalizedDisplayNames></AppDataSource></AppManagementSetting>")
            Assert.Equal(ResourceFileFormat.fileFormatType.TSRegXML, f.type)
            Assert.Equal({"appName|en-US|1033|TS Docs", "appName|xx-XX|9|TS ?", "appName|fr-FR|1036|TS Documents"}, Entries(f))
            Assert.Equal("en-us", f.locale)
        End Using
    End Sub

    <Fact>
    Public Sub AnInvalidFileHasNoResources()
        Using sb As New Sandbox()
            Dim f As ResourceFileFormat = Read(sb, "lang/bad.xml", "<root><resource>")
            Assert.Equal(ResourceFileFormat.fileFormatType.Invalid, f.type)
            Assert.Empty(f.resources)
            f = Read(sb, "lang/other.xml", "<root><notALocale><x>1</x></notALocale></root>")
            Assert.Equal(ResourceFileFormat.fileFormatType.Invalid, f.type)
        End Using
    End Sub

    <Fact>
    Public Sub ModifyStringResourceReachesTheUpdaterThroughCreateObject()
        Using sb As New Sandbox()
            Dim dll As String = sb.Write("res.dll", "MZ")
            GetType(resourceUpdater.resourceManagerClass).ToString() ' the updater's assembly is loaded, as in 016
            Assert.True(CommonUtils.ResourceUtil.ModifyStringResource("", dll, 7, "Seven", 1033))
            Assert.Equal("7" & vbTab & "1033" & vbTab & "Seven", IO.File.ReadAllText(dll & ".strings").Trim())
        End Using
    End Sub

End Class
