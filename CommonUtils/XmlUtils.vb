' Builds XML content: each helper creates a node from the given document and attaches it to the
' parent node, or to the document itself when no parent is given.
Imports System.Xml
Public Class XmlUtils
    Public Shared Function addNode(ByRef xmlDoc As XmlDocument, ByVal name As String, Optional ByVal value As String = Nothing, Optional ByVal parentNode As Xml.XmlNode = Nothing)

        Dim newNode As System.Xml.XmlNode = xmlDoc.CreateElement(name)

        If value IsNot Nothing Then
            newNode.InnerText = value
        End If

        ' Without a parent the element becomes the document root, so a second parentless call
        ' fails because a document holds only one root element.
        If parentNode Is Nothing Then
            xmlDoc.AppendChild(newNode)
        Else
            parentNode.AppendChild(newNode)
        End If

        Return newNode

    End Function

    Public Shared Function addAttribute(ByRef xmlDoc As XmlDocument, ByVal name As String, ByVal value As String, ByRef parentNode As XmlNode) As Xml.XmlAttribute

        Dim newAttr As Xml.XmlAttribute = xmlDoc.CreateAttribute(name)
        newAttr.Value = value
        parentNode.Attributes.Append(newAttr)
        Return newAttr

    End Function

End Class
