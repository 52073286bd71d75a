Imports System.Xml

Public Class XML

    ''' <summary>
    ''' Makes sure each element of the path exists under the node (a path that starts with / starts
    ''' from the document), creating what is missing, and sets the last element's text to the value.
    ''' </summary>
    Public Shared Sub MakeXPath(document As XmlDocument, node As XmlNode, xpath As String, value As String)
        Dim current As XmlNode = If(xpath.StartsWith("/"), document, node)
        For Each name As String In xpath.Split(New Char() {"/"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim child As XmlNode = current.SelectSingleNode(name)
            If child Is Nothing Then child = current.AppendChild(document.CreateElement(name))
            current = child
        Next
        current.InnerText = value
    End Sub

End Class
