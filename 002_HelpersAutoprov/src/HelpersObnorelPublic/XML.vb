Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Web
Imports System.Xml

Namespace HelpersObnorelPublic
    ''' <summary>Building, converting, answering and editing XML documents.</summary>
    Public Class XML

        ''' <summary>
        ''' Sets the value of the node that xpath selects in the XML file (xpath relative to the root
        ''' element unless it starts with "/") and saves the file. For a record element such as
        ''' &lt;field&gt;&lt;id&gt;x&lt;/id&gt;&lt;value&gt;..&lt;/value&gt;&lt;/field&gt; (a DataSet
        ''' row) its "value" child is set, and created when missing; for a leaf its text. A missing
        ''' file or node leaves everything unchanged.
        ''' </summary>
        Public Shared Sub SetNodeValue(ByVal filePath As String, ByVal xpath As String, ByVal value As String)
            If Not File.Exists(filePath) Then Return
            Dim doc As New XmlDocument
            Using fs As New FileStream(filePath, FileMode.Open, FileAccess.Read)
                doc.Load(fs)
            End Using
            If doc.DocumentElement Is Nothing Then Return
            Dim node As XmlNode = If(xpath.StartsWith("/"), doc.SelectSingleNode(xpath), doc.DocumentElement.SelectSingleNode(xpath))
            If node Is Nothing Then Return
            If node.NodeType = XmlNodeType.Element AndAlso node.SelectNodes("*").Count > 0 Then
                Dim valueNode As XmlNode = node.SelectSingleNode("value")
                If valueNode Is Nothing Then valueNode = node.AppendChild(doc.CreateElement("value"))
                valueNode.InnerText = If(value, "")
            ElseIf node.NodeType = XmlNodeType.Element Then
                node.InnerText = If(value, "")
            Else
                node.Value = If(value, "")
            End If
            doc.Save(filePath)
        End Sub

        Public Class XmlBuilder

            ''' <summary>An attribute for XmlAppendNode; the value is written as invariant text.</summary>
            Public Class XmlNodeAttribute
                Public Property Name As String
                Public Property Value As Object

                Public Sub New(ByVal name As String, ByVal value As Object)
                    Me.Name = name
                    Me.Value = value
                End Sub
            End Class

            ''' <summary>
            ''' A document with an XML declaration (version 1.0, UTF-8) followed by the empty root
            ''' element, so ChildNodes(0) is the declaration and ChildNodes(1) the root.
            ''' </summary>
            Public Shared Function XmlInitXmlDoc(ByVal rootName As String) As XmlDocument
                Dim doc As New XmlDocument
                doc.AppendChild(doc.CreateXmlDeclaration("1.0", "utf-8", Nothing))
                doc.AppendChild(doc.CreateElement(rootName))
                Return doc
            End Function

            ''' <summary>Appends the element name with the text of value (none for Nothing or "") to parent and returns it.</summary>
            Public Shared Function XmlAppendNode(ByVal doc As XmlDocument, ByVal parent As XmlNode, ByVal name As String, ByVal value As Object) As XmlNode
                Return XmlAppendNode(doc, parent, name, CType(Nothing, List(Of XmlNodeAttribute)), value)
            End Function

            Public Shared Function XmlAppendNode(ByVal doc As XmlDocument, ByVal parent As XmlNode, ByVal name As String, ByVal attribute As XmlNodeAttribute, ByVal value As Object) As XmlNode
                Return XmlAppendNode(doc, parent, name, New List(Of XmlNodeAttribute) From {attribute}, value)
            End Function

            Public Shared Function XmlAppendNode(ByVal doc As XmlDocument, ByVal parent As XmlNode, ByVal name As String, ByVal attributes As List(Of XmlNodeAttribute), ByVal value As Object) As XmlNode
                Dim element As XmlElement = doc.CreateElement(name)
                If attributes IsNot Nothing Then
                    For Each a As XmlNodeAttribute In attributes
                        If a IsNot Nothing Then element.SetAttribute(a.Name, ToText(a.Value))
                    Next
                End If
                Dim text As String = ToText(value)
                If text > "" Then element.InnerText = text
                If parent Is Nothing Then parent = doc.DocumentElement
                parent.AppendChild(element)
                Return element
            End Function

            ''' <summary>Replaces the response of the current request with the document (text/xml, UTF-8); endResponse ends it.</summary>
            Public Shared Sub XmlResponseToPage(ByVal doc As XmlDocument, ByVal endResponse As Boolean)
                Dim ctx As HttpContext = HttpContext.Current
                If Not HTTP.CanWrite(ctx) Then Return
                Dim response As HttpResponse = ctx.Response
                response.Clear()
                Try
                    response.ContentType = "text/xml"
                    response.ContentEncoding = New UTF8Encoding(False)
                    response.Charset = "utf-8"
                Catch
                    ' Headers already sent by an earlier flush.
                End Try
                response.Write(Converts.XmlDocToString(doc))
                If endResponse Then HTTP.EndCurrentResponse(ctx)
            End Sub

            Private Shared Function ToText(ByVal value As Object) As String
                If value Is Nothing OrElse TypeOf value Is DBNull Then Return ""
                Return Convert.ToString(value, CultureInfo.InvariantCulture)
            End Function

        End Class

        Public Class Converts

            ''' <summary>The document as UTF-8 bytes (no byte order mark).</summary>
            Public Shared Function XmlDocToBytes(ByVal doc As XmlDocument) As Byte()
                Return New UTF8Encoding(False).GetBytes(XmlDocToString(doc))
            End Function

            ''' <summary>The document as text (its OuterXml, declaration included). Nothing gives "".</summary>
            Public Shared Function XmlDocToString(ByVal doc As XmlDocument) As String
                If doc Is Nothing Then Return ""
                Return doc.OuterXml
            End Function

        End Class

    End Class
End Namespace
