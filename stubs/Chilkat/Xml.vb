' Stand-in for Chilkat.Xml (the Chilkat library is not served here), over System.Xml.
' An Xml object points at one element of a document; only the members Form1 calls.
Namespace Chilkat
    Public Class Xml
        Private node As System.Xml.XmlElement

        Public Sub New()
            Dim doc As New System.Xml.XmlDocument
            node = doc.AppendChild(doc.CreateElement("unnamed"))
        End Sub

        Private Sub New(ByVal element As System.Xml.XmlElement)
            node = element
        End Sub

        Private Shared Function Wrap(ByVal element As System.Xml.XmlNode) As Xml
            If element Is Nothing Then Return Nothing
            Return New Xml(element)
        End Function

        Public Function LoadXmlFile(ByVal path As String) As Boolean
            Try
                Dim doc As New System.Xml.XmlDocument
                doc.Load(path)
                node = doc.DocumentElement
                Return True
            Catch
                Return False
            End Try
        End Function

        Public Function SaveXml(ByVal path As String) As Boolean
            Try
                node.OwnerDocument.Save(path)
                Return True
            Catch
                Return False
            End Try
        End Function

        Public WriteOnly Property Tag() As String
            Set(ByVal value As String)
                ' Attributes are not copied onto the new element, so renaming drops them, whereas
                ' Chilkat's Tag changes only the name and keeps them.
                Dim renamed As System.Xml.XmlElement = node.OwnerDocument.CreateElement(value)
                Do While node.HasChildNodes
                    renamed.AppendChild(node.FirstChild)
                Loop
                node.ParentNode.ReplaceChild(renamed, node)
                node = renamed
            End Set
        End Property

        Public WriteOnly Property Encoding() As String
            Set(ByVal value As String)
                Dim doc As System.Xml.XmlDocument = node.OwnerDocument
                If TypeOf doc.FirstChild Is System.Xml.XmlDeclaration Then doc.RemoveChild(doc.FirstChild)
                doc.PrependChild(doc.CreateXmlDeclaration("1.0", value, Nothing))
            End Set
        End Property

        Public Function FirstChild() As Xml
            Return Wrap(node.SelectSingleNode("*"))
        End Function

        Public Function NextSibling() As Xml
            Dim sibling As System.Xml.XmlNode = node.NextSibling
            Do Until sibling Is Nothing OrElse TypeOf sibling Is System.Xml.XmlElement
                sibling = sibling.NextSibling
            Loop
            Return Wrap(sibling)
        End Function

        Public Function GetChildWithTag(ByVal tag As String) As Xml
            Return Wrap(node.Item(tag))
        End Function

        Public Function GetChildContent(ByVal tag As String) As String
            Dim child As System.Xml.XmlElement = node.Item(tag)
            If child Is Nothing Then Return Nothing
            Return child.InnerText
        End Function

        Public Function NewChild(ByVal tag As String, ByVal content As String) As Xml
            Dim child As System.Xml.XmlElement = node.OwnerDocument.CreateElement(tag)
            child.InnerText = content
            Return New Xml(node.AppendChild(child))
        End Function

        Public Sub NewChild2(ByVal tag As String, ByVal content As String)
            NewChild(tag, content)
        End Sub

        Public Sub GetRoot2()
            node = node.OwnerDocument.DocumentElement
        End Sub
    End Class
End Namespace
