' Stand-in for Microsoft's XML library MSXML2 (a COM library, not had here), written from the
' project's own calls over System.Xml: a document that loads XML text and hands out its root.
Imports System.Xml

Namespace MSXML2

    Public Class DOMDocument26
        Private ReadOnly mDoc As New XmlDocument

        ''' <summary>Loads the XML text; False when it is not well formed.</summary>
        Public Function loadXML(ByVal xml As String) As Boolean
            Try
                mDoc.LoadXml(xml)
                Return True
            Catch ex As XmlException
                Return False
            End Try
        End Function

        Public ReadOnly Property documentElement As IXMLDOMElement
            Get
                If mDoc.DocumentElement Is Nothing Then Return Nothing
                Return New IXMLDOMElement(mDoc.DocumentElement)
            End Get
        End Property
    End Class

    ''' <summary>An element of a DOMDocument26.</summary>
    Public Class IXMLDOMElement
        Friend ReadOnly Element As XmlElement

        Friend Sub New(ByVal e As XmlElement)
            Element = e
        End Sub
    End Class
End Namespace
