' Stand-in for the outside helper library HelpersObnorelPublic (XML): XmlDocument builders,
' converters and a node-value setter for XML files, written from the callers in src/.
Namespace HelpersObnorelPublic

    Public Class XML

        Public Class Converts

            Public Shared Function IndentXML(doc As XmlDocument) As String
                Dim sb As New System.Text.StringBuilder
                Using w As XmlWriter = XmlWriter.Create(sb, New XmlWriterSettings With {.Indent = True, .OmitXmlDeclaration = True})
                    doc.Save(w)
                End Using
                Return sb.ToString
            End Function

            ''' <summary>The document as UTF-8 bytes (no byte order mark).</summary>
            Public Shared Function XmlDocToBytes(doc As XmlDocument) As Byte()
                Using ms As New IO.MemoryStream
                    Using w As XmlWriter = XmlWriter.Create(ms, New XmlWriterSettings With {.Encoding = New System.Text.UTF8Encoding(False)})
                        doc.Save(w)
                    End Using
                    Return ms.ToArray
                End Using
            End Function

            Public Shared Function XmlDocToString(doc As XmlDocument) As String
                Return doc.OuterXml
            End Function

        End Class

        Public Class XmlBuilder

            Public Class XmlNodeAttribute
                Public Property Name As String
                Public Property Value As String

                Public Sub New(name As String, value As String)
                    Me.Name = name
                    Me.Value = value
                End Sub
            End Class

            ''' <summary>A document holding an XML declaration (ChildNodes(0)) and the root element (ChildNodes(1)).</summary>
            Public Shared Function XmlInitXmlDoc(rootName As String) As XmlDocument
                Dim doc As New XmlDocument
                doc.AppendChild(doc.CreateXmlDeclaration("1.0", "utf-8", Nothing))
                doc.AppendChild(doc.CreateElement(rootName))
                Return doc
            End Function

            ''' <summary>Appends a new element with the attributes and inner XML to the parent node.</summary>
            Public Shared Function XmlAppendNode(doc As XmlDocument, parent As XmlNode, nodeName As String, attributes As List(Of XmlNodeAttribute), innerXml As String) As XmlNode
                Dim node As XmlElement = doc.CreateElement(nodeName)
                If attributes IsNot Nothing Then
                    For Each attr As XmlNodeAttribute In attributes
                        node.SetAttribute(attr.Name, attr.Value)
                    Next
                End If
                If Not String.IsNullOrEmpty(innerXml) Then node.InnerXml = innerXml
                parent.AppendChild(node)
                Return node
            End Function

        End Class

        ''' <summary>
        ''' Sets the text of the node that the XPath (relative to the root element) selects in the file, and saves it.
        ''' A selected record element with a "value" child (DataSet XML such as system.config) gets that child set.
        ''' </summary>
        Public Shared Function SetNodeValue(xmlFilePath As String, xpath As String, value As String) As Boolean
            Dim doc As New XmlDocument
            doc.Load(xmlFilePath)
            Dim node As XmlNode = doc.DocumentElement.SelectSingleNode(xpath)
            If node Is Nothing Then Return False
            Dim valueNode As XmlNode = node.SelectSingleNode("value")
            If valueNode IsNot Nothing Then node = valueNode
            node.InnerText = value
            doc.Save(xmlFilePath)
            Return True
        End Function

    End Class

End Namespace
