' Stand-in for the outside library HelpersObnorelPublic: only the members this program calls, written from its callers.
Imports System.Xml

Public NotInheritable Class XML

    ''' <summary>
    ''' Sets the value of a field of an XML settings file (DataSet.WriteXml rows
    ''' &lt;field&gt;&lt;id/&gt;&lt;value/&gt;&lt;/field&gt;) and saves the file. selector is an XPath
    ''' from the root element to the field, e.g. field[id="x"]; its "value" child is set, and
    ''' added when the file left it out.
    ''' </summary>
    Public Shared Sub SetNodeValue(ByVal xmlFilePath As String, ByVal selector As String, ByVal value As String)
        Dim doc As New XmlDocument
        Using fs As New IO.FileStream(xmlFilePath, IO.FileMode.Open, IO.FileAccess.Read)
            doc.Load(fs)
        End Using
        Dim field As XmlNode = doc.DocumentElement.SelectSingleNode(selector)
        If field Is Nothing Then Return
        Dim valueNode As XmlNode = field.SelectSingleNode("value")
        If valueNode Is Nothing Then valueNode = field.AppendChild(doc.CreateElement("value"))
        valueNode.InnerText = value
        Using fs As New IO.FileStream(xmlFilePath, IO.FileMode.Create)
            doc.Save(fs)
        End Using
    End Sub

    ''' <summary>Builds an XML answer and writes it to the current response.</summary>
    Public Class XmlBuilder

        Public Class XmlNodeAttribute
            Public Name As String
            Public Value As String
            Public Sub New(ByVal name As String, ByVal value As String)
                Me.Name = name
                Me.Value = value
            End Sub
        End Class

        ''' <summary>A document whose ChildNodes(0) is the declaration and ChildNodes(1) the root element.</summary>
        Public Shared Function XmlInitXmlDoc(Optional ByVal rootName As String = "NinjaAutoprov") As XmlDocument
            Dim doc As New XmlDocument
            doc.AppendChild(doc.CreateXmlDeclaration("1.0", "utf-8", Nothing))
            doc.AppendChild(doc.CreateElement(rootName))
            Return doc
        End Function

        ''' <summary>Appends the element name with innerText under parent and returns it.</summary>
        Public Shared Function XmlAppendNode(ByVal doc As XmlDocument, ByVal parent As XmlNode, ByVal name As String, ByVal innerText As String) As XmlNode
            Return XmlAppendNode(doc, parent, name, New List(Of XmlNodeAttribute), innerText)
        End Function

        Public Shared Function XmlAppendNode(ByVal doc As XmlDocument, ByVal parent As XmlNode, ByVal name As String, ByVal attribute As XmlNodeAttribute, ByVal innerText As String) As XmlNode
            Return XmlAppendNode(doc, parent, name, New List(Of XmlNodeAttribute) From {attribute}, innerText)
        End Function

        Public Shared Function XmlAppendNode(ByVal doc As XmlDocument, ByVal parent As XmlNode, ByVal name As String, ByVal attributes As List(Of XmlNodeAttribute), ByVal innerText As String) As XmlNode
            Dim node As XmlElement = doc.CreateElement(name)
            For Each attr As XmlNodeAttribute In attributes
                node.SetAttribute(attr.Name, attr.Value)
            Next
            node.InnerText = innerText
            Return parent.AppendChild(node)
        End Function

        ''' <summary>The document as the whole response, text/xml in UTF-8.</summary>
        Public Shared Sub XmlResponseToPage(ByVal doc As XmlDocument)
            Dim resp As HttpResponse = HttpContext.Current.Response
            resp.Clear()
            resp.ContentType = "text/xml"
            resp.ContentEncoding = Text.Encoding.UTF8
            resp.Write(doc.OuterXml)
        End Sub
    End Class

    ''' <summary>An answer &lt;Root&gt;&lt;SubRoot&gt;&lt;name&gt;value&lt;/name&gt;...&lt;/SubRoot&gt;&lt;/Root&gt;.</summary>
    Public Class XMLResponse
        Public RootNodeName As String = "NinjaAutoprov"
        Public SubRootNodeName As String = ""
        Public Nodes As New List(Of Node)

        Public Class Node
            Public Name As String
            Public Value As String
            Public Sub New(ByVal name As String, ByVal value As String)
                Me.Name = name
                Me.Value = value
            End Sub
        End Class

        Public Sub ResponseToPage()
            Dim doc As XmlDocument = XmlBuilder.XmlInitXmlDoc(RootNodeName)
            Dim subRoot As XmlNode = XmlBuilder.XmlAppendNode(doc, doc.DocumentElement, SubRootNodeName, "")
            For Each n As Node In Nodes
                XmlBuilder.XmlAppendNode(doc, subRoot, n.Name, n.Value)
            Next
            XmlBuilder.XmlResponseToPage(doc)
        End Sub
    End Class

End Class
