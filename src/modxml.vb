Imports System.Xml

Module modxml
    ''' <summary>
    ''' InnerText is escaped when the document is written, so pass raw text. Text already run
    ''' through formatstringforXML would be escaped twice.
    ''' </summary>
    Public Sub createXMLInnerTextNode(ByRef doc As XmlDocument, ByRef parentnode As XmlNode, ByVal name As String, ByVal data As String)
        'this function just creates a parent node with <name>data in it
        Dim parent_xml_data As XmlNode = doc.CreateElement(name)
        parent_xml_data.InnerText = data
        parentnode.AppendChild(parent_xml_data)
    End Sub
    Public Function createXMLNewNode(ByRef doc As XmlDocument, ByRef parentnode As XmlNode, ByVal name As String) As XmlNode
        'this function just creates a new node under the parent node and returns a reference to it
        'doc = the document
        'parentnode = reference to the node or document to add to
        Dim a As XmlNode = doc.CreateElement(name)
        parentnode.AppendChild(a)
        Return a
    End Function
    ''' <summary>
    ''' Escapes markup characters one at a time, e.g. "a&lt;b &amp; c" becomes "a&amp;lt;b &amp;amp;
    ''' c". Empty or Nothing gives "".
    ''' </summary>
    Public Function formatstringforXML(ByVal source As String) As String
        Dim a As String = ""
        If source <> "" Then
            Dim v As Integer
            For v = 0 To source.Length - 1
                Dim letter As String = source.Substring(v, 1)
                If letter = "<" Then
                    a = a & "&lt;"
                ElseIf letter = ">" Then
                    a = a & "&gt;"
                ElseIf letter = "'" OrElse letter = "°" Then
                    a = a & "&apos;"
                ElseIf letter = """" Then
                    a = a & "&quot;"
                ElseIf letter = "&" Then
                    a = a & "&amp;"
                Else
                    a = a & source.Substring(v, 1)
                End If
            Next v
        End If
        Return a
    End Function
End Module
