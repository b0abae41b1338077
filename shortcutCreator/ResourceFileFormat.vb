' Reads one localization file in XML or XAML, works out which locale it belongs to, and collects
' its translated strings as locResource entries. The constructor loads a shared locale lookup
' table from an embedded resource if it is still empty. It then takes the locale from the deepest
' folder name, or else the whole base name, or else the text after the last underscore, or else
' "en-us". Next it parses the file and tries the layouts in a fixed order, filling resources and
' setting type, or setting type to Invalid. convertToFiveLetterCode, localeDesc and LCID all read
' that one shared table, so their results depend on whether it loaded.
Imports System
Imports System.Xml

Public Class ResourceFileFormat

    Public fileName As String
    Public filePath As String
    Public fileExt As String
    ''' <summary>
    ''' Set by the constructor to the first layout that matches, or to Invalid when the file cannot
    ''' be loaded or no layout fits.
    ''' </summary>
    Public type As fileFormatType

    Public Enum fileFormatType
        ResourceXML     '<root><resource><name>appName</name><value>blah</value></resource></root>
        ResLocaleXML   '<root><resourceName><locale>blah</locale></resourceName></root>
        LocaleResXML   '<root><locale><ResourceName>blah</ResourceName></locale></root>
        LocaleXAML      '<root x:Key="appName" xmlns:x="http://schemas.microsoft.com/winfx/2006/xaml">blah</root>
        TSRegXML        '<AppManagementSetting><AppDataSource ApplicationName="TS Document Delivery Service"><LocalizedDisplayNames><Entries><Entry Key="1033" Value="TS Document Delivery Service" /></Entries></LocalizedDisplayNames></AppDataSource></AppManagementSetting>
        ''' <summary>
        ''' Covers both an unreadable file and a parsed document whose shape matches none of the
        ''' other layouts.
        ''' </summary>
        Invalid
    End Enum

    ''' <summary>
    ''' Shared by every instance and by locResource. It stays without a DocumentElement if the
    ''' embedded resource cannot be loaded, and each reader checks for that case before querying it.
    ''' </summary>
    Private Shared localeLookupXmlDoc As XmlDocument = New XmlDocument
    ''' <summary>
    ''' The locale as found, normalized by formatLocale to lowercase with a hyphen. It may hold two
    ''' or five letters.
    ''' </summary>
    Private locale2or5Letter As String = ""
    ''' <summary>
    ''' The xx-XX form derived from locale2or5Letter, used by localeDesc.
    ''' </summary>
    Private locale5Letter As String = ""

    Public ReadOnly Property localeDesc() As String
        Get

            If localeLookupXmlDoc.DocumentElement Is Nothing Then
                Return "localesLookup is not loaded"
            Else

                'get locale description from localesLookup cache
                Dim locNode As XmlNode = localeLookupXmlDoc.DocumentElement.SelectSingleNode("lookup[fiveLetter='" & locale5Letter & "']")
                If locNode Is Nothing Then
                    Return "Invalid locale"
                Else
                    Return locNode.SelectSingleNode("name").InnerText
                End If
            End If
        End Get
    End Property
    Public Property locale() As String
        Get
            ' is5LetterFormat picks between the two stored forms. The setter changes both, and
            ' with them localeDesc.
            Return IIf(is5LetterFormat, locale5Letter, locale2or5Letter)
        End Get
        Set(ByVal value As String)
            ' Uses the same normalization as the constructor, e.g. "PT_br" becomes "pt-br" here
            ' and then "pt-BR" below.
            locale2or5Letter = formatLocale(value)
            locale5Letter = convertToFiveLetterCode(locale2or5Letter)
        End Set
    End Property
    ''' <summary>
    ''' Only changes which form the locale getter, and so ToString, reports. The locales already
    ''' stored in resources are unaffected.
    ''' </summary>
    Public is5LetterFormat As Boolean = False

    ''' <summary>
    ''' Filled only by the constructor. Each entry's locale is converted to five letters inside
    ''' locResource.
    ''' </summary>
    Public resources As New List(Of locResource)

    Public Overrides Function ToString() As String
        If type = fileFormatType.Invalid Then
            Return fileName & " (" & locale & ")" & " -- Invalid xml or format"
        Else
            Return fileName & " (" & locale & ")"
        End If
    End Function

    Public Sub New(ByVal path As String)

        'load localesLookup xml database cache if necessary
        Try
            If localeLookupXmlDoc.DocumentElement Is Nothing Then
                Dim localAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
                Dim appName As String = localAssembly.GetName.Name
                ' The resource name is the executing assembly's name followed by
                ' ".localesLookup.xml". Any failure is swallowed, leaving the table empty, so the
                ' next instance tries again.
                localeLookupXmlDoc.Load(localAssembly.GetManifestResourceStream(appName & ".localesLookup.xml"))
            End If
        Catch ex As Exception
        End Try

        filePath = path
        ' Only backslashes count as separators here and in the folder scan below.
        fileName = filePath.Substring(filePath.LastIndexOf("\") + 1)

        'assume locale will be found in the folder structure
        Dim ptr As Integer = fileName.LastIndexOf(".")
        Dim fileNameWithoutExt As String = fileName.Substring(0, ptr)
        ' Lowercased so that ".XAML" also selects the XAML branch.
        fileExt = fileName.Substring(ptr + 1).ToLower

        'lookup locale in folder structure first
        For i As Integer = (filePath.Split("\")).Length - 1 To 0 Step -1
            Dim fs As String = filePath.Split("\")(i)
            If isValidLocale(fs) Then
                locale2or5Letter = fs.ToLower
                Exit For
            End If
        Next

        'locale not found in folder structure, check filename sans ext
        If locale2or5Letter = "" Then
            If isValidLocale(fileNameWithoutExt) Then
                locale2or5Letter = fileNameWithoutExt.ToLower
            End If
        End If

        'locale not found in filename sans ext, check end of filename
        If locale2or5Letter = "" Then
            ' For "strings_de-DE.xml" the whole base name fails the check and "de-DE" after the
            ' underscore passes. For "strings_de_DE.xml" only "DE" follows the last underscore,
            ' giving "de".
            ptr = fileNameWithoutExt.LastIndexOf("_")
            If ptr <> -1 Then
                Dim localeInFileNameSansExt As String = fileNameWithoutExt.Substring(ptr + 1)
                If isValidLocale(localeInFileNameSansExt) Then
                    locale2or5Letter = localeInFileNameSansExt.ToLower
                End If
            End If
        End If

        'locale not yet found, assume english
        If locale2or5Letter = "" Then locale2or5Letter = "en-us"

        'ensure locale is in correct format
        locale2or5Letter = formatLocale(locale2or5Letter)
        ' Computed once here. The parsing branches below pass locale2or5Letter, which locResource
        ' converts again.
        locale5Letter = convertToFiveLetterCode(locale2or5Letter)

        'get efXML contents
        Dim contentXmlDoc As XmlDocument = New XmlDocument()
        Dim loadedOk As Boolean = False
        Try
            contentXmlDoc.Load(path)
            ' When loading fails, type becomes Invalid and resources stays empty.
            loadedOk = True
        Catch ex As Exception
            type = fileFormatType.Invalid
        End Try

        If loadedOk Then

            'type can be one of the following
            '<root><resource><name>appName</name><value>blah</value></resource></root>
            '<root><resourceName><locale>blah</locale></resourceName></root>
            '<root><locale><ResourceName>blah</ResourceName></locale></root>
            '<AppManagementSetting><AppDataSource ApplicationName="TS Document Delivery Service"><LocalizedDisplayNames><Entries><Entry Key="1033" Value="TS Document Delivery Service" /></Entries></LocalizedDisplayNames></AppDataSource></AppManagementSetting>

            Dim rootNode As XmlNode = contentXmlDoc.DocumentElement

            'validate that this root node type is of LocaleXAML format
            If fileExt = "xaml" Then
                ' Chosen by extension alone, and no other layout is tried for .xaml files.
                type = fileFormatType.LocaleXAML
                ' A keyed root holds the text itself; otherwise each keyed child element does.
                If rootNode.Attributes("x:Key") IsNot Nothing Then resources.Add(New locResource(rootNode.Attributes("x:Key").Value, rootNode.InnerText, locale2or5Letter))
                For Each res As XmlNode In rootNode.ChildNodes
                    ' Skips comments, whitespace and text nodes so that only elements become
                    ' resources.
                    If res.NodeType <> XmlNodeType.Element Then Continue For
                    resources.Add(New locResource(res.Attributes("x:Key").Value, res.InnerText, locale2or5Letter))
                Next
                Return
            End If

            ' Any missing node or attribute in the layouts below lands in the Catch as Invalid.
            ' Entries added before the failure remain in resources.
            Try

                'validate that this root node type is of resourceXML format
                If rootNode.FirstChild.Name = "resource" Then
                    type = fileFormatType.ResourceXML
                    For Each res As XmlNode In rootNode.ChildNodes
                        resources.Add(New locResource(res.SelectSingleNode("name").InnerText, res.SelectSingleNode("value").InnerText, locale2or5Letter))
                    Next
                    Return
                End If

                ' The resource name is always "appName", and each entry's Key attribute (an LCID)
                ' supplies the locale instead of the locale found from the path; an unknown LCID
                ' falls back like any unknown locale.
                If rootNode.Name = "AppManagementSetting" Then
                    type = fileFormatType.TSRegXML
                    For Each appDataSource As XmlNode In rootNode.SelectNodes("AppDataSource/LocalizedDisplayNames/Entries/Entry")
                        Dim key As String = appDataSource.Attributes.GetNamedItem("Key").Value
                        ' When the table is empty or has no row for that LCID, the raw key is
                        ' passed on. A four-character key such as "1033" then becomes "xx-XX" in
                        ' convertToFiveLetterCode.
                        Dim fiveLetter As XmlNode = If(localeLookupXmlDoc.DocumentElement Is Nothing, Nothing, localeLookupXmlDoc.DocumentElement.SelectSingleNode("lookup[lcid='" & key & "']/fiveLetter"))
                        resources.Add(New locResource("appName", appDataSource.Attributes.GetNamedItem("Value").Value, If(fiveLetter Is Nothing, key, fiveLetter.InnerText)))
                    Next
                    Return
                End If

                'validate that this root node type is of LocaleResXML format
                Dim isResLocaleXML As Boolean = True
                For Each resxml As XmlNode In rootNode.ChildNodes
                    If Not isValidLocale(resxml.Name) Then
                        isResLocaleXML = False
                        Exit For
                    End If
                Next
                If isResLocaleXML Then
                    type = fileFormatType.LocaleResXML
                    ' With a single locale element, the locale from the path replaces the
                    ' element's name. A file under "\de\" holding only <fr> is therefore stored as
                    ' German.
                    Dim onlyOneLocaleInFile As Boolean = (rootNode.ChildNodes.Count <= 1)
                    For Each locNode As XmlNode In rootNode.ChildNodes
                        For Each resNode As XmlNode In locNode.ChildNodes
                            resources.Add(New locResource(resNode.Name, resNode.InnerText, IIf(onlyOneLocaleInFile, locale2or5Letter, locNode.Name)))
                        Next
                    Next
                    Return
                End If

                'validate that this root node type is of ResLocaleXML format
                Dim isLocaleResXML As Boolean = True
                For Each resxml As XmlNode In rootNode.ChildNodes
                    For Each locale As XmlNode In resxml.ChildNodes
                        If Not isValidLocale(locale.Name) Then
                            isLocaleResXML = False
                            Exit For
                        ElseIf Not isLocaleResXML Then
                            Exit For
                        End If
                    Next
                Next
                If isLocaleResXML Then
                    type = fileFormatType.ResLocaleXML

                    For Each resxml As XmlNode In rootNode.ChildNodes
                        ' Decided per resource, so a resource with a single locale child takes the
                        ' path's locale.
                        Dim onlyOneLocaleInFile As Boolean = (resxml.ChildNodes.Count <= 1)
                        For Each locNode As XmlNode In resxml.ChildNodes
                            resources.Add(New locResource(resxml.Name, locNode.InnerText, IIf(onlyOneLocaleInFile, locale2or5Letter, locNode.Name)))
                        Next
                    Next
                    Return
                End If

                ' Reached when the document parsed but matched no layout.
                type = fileFormatType.Invalid
            Catch
                type = fileFormatType.Invalid
            End Try
        End If

    End Sub

    ''' <summary>
    ''' The "no" check runs before lowercasing, so only a lowercase "no" is mapped to "nb".
    ''' </summary>
    Private Function formatLocale(ByVal src) As String
        src = src.Replace("_", "-")
        If src = "no" Then src = "nb" 'converts no to nb
        src = src.ToLower
        Return src
    End Function

    ''' <summary>
    ''' Two-letter codes are looked up by twoOrFiveLetter, then by twoLetterAlternate. Five-letter
    ''' codes pass through. Other lengths, or two-letter codes with no match, keep "xx-xx".
    ''' </summary>
    Public Shared Function convertToFiveLetterCode(ByVal localeToConvert As String)
        Dim fiveLetterLocale As String = "xx-xx"
        If localeToConvert.Length = 2 Then
            'convert two-letter code to five-letter code
            If Not localeLookupXmlDoc.DocumentElement Is Nothing Then
                Dim localeNode As XmlNode = localeLookupXmlDoc.DocumentElement.SelectSingleNode("lookup[twoOrFiveLetter='" & localeToConvert & "']")
                If localeNode Is Nothing Then localeNode = localeLookupXmlDoc.DocumentElement.SelectSingleNode("lookup[twoLetterAlternate='" & localeToConvert & "']")
                If Not localeNode Is Nothing Then fiveLetterLocale = localeNode.SelectSingleNode("fiveLetter").InnerText
            End If
        ElseIf localeToConvert.Length = 5 Then
            fiveLetterLocale = localeToConvert
        End If

        'ensure 5 letter code is in the correct format (ie xx-XX)
        fiveLetterLocale = fiveLetterLocale.Substring(0, 2).ToLower & "-" & fiveLetterLocale.Substring(3, 2).ToUpper
        Return fiveLetterLocale
    End Function

    ''' <summary>
    ''' Checks only the shape of the string, not the lookup table, so "zz" or "ab_cd" passes.
    ''' </summary>
    Public Shared Function isValidLocale(ByVal src As String) As Boolean

        'checks [alpha]-[alpha] formatted string
        If src.Length = 5 Then
            ' A middle character other than "-" or "_" matches no Case. The code falls through to
            ' the two-character check, which fails for length 5, so the result is False.
            Select Case src.Substring(2, 1)
                Case "-", "_"
                    For locLetterPosition As Integer = 0 To src.Length - 1
                        If locLetterPosition <> 2 Then
                            Select Case Asc(src.Chars(locLetterPosition))
                                Case 65 To 90, 97 To 122    'locale is A-Z or a-z
                                Case Else
                                    Return False
                            End Select
                        End If
                    Next
                    Return True
            End Select
        End If

        'checks strings with 2 characters only
        If src.Length = 2 Then
            For Each c As Char In src.ToCharArray
                Select Case Asc(c)
                    Case 65 To 90, 97 To 122    'locale is A-Z or a-z
                    Case Else
                        Return False
                End Select
            Next
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' One translated string: its resource name, its text and its locale in five-letter form.
    ''' </summary>
    Public Class locResource
        Public resName As String
        Public resValue As String
        Public resLocale As String

        Public Sub New(ByVal name As String, ByVal value As String, ByVal locale As String)
            resName = name
            resValue = value
            resLocale = convertToFiveLetterCode(locale)    'always convert to 5 letter code
        End Sub

        ''' <summary>
        ''' Returns 9 when the table is empty or has no row for resLocale. Otherwise the lcid text
        ''' is converted implicitly to Integer.
        ''' </summary>
        Public ReadOnly Property LCID() As Integer
            Get
                If localeLookupXmlDoc.DocumentElement Is Nothing Then
                    Return 9
                Else
                    Dim localeNode As XmlNode = localeLookupXmlDoc.DocumentElement.SelectSingleNode("lookup[fiveLetter='" & resLocale & "']")
                    If localeNode Is Nothing Then
                        Return 9
                    Else
                        Return localeNode.SelectSingleNode("lcid").InnerText
                    End If
                End If
            End Get
        End Property

    End Class

End Class
