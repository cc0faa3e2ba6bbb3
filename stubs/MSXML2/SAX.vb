' Stand-in for the MSXML2 COM library (Microsoft XML 3.0), which is not to be had here: the SAX
' reader that 007's generatealert uses (SAXXMLReader30 with contentHandler and parse) and the
' handler interfaces that its clsCommonparser implements. parse reads the text with System.Xml and
' calls the handler in document order: startElement, characters (the whole text of a node in one
' call), endElement with the qualified name, for every element including the outer ones.
Imports System.IO
Imports System.Xml

Public Interface IVBSAXLocator
End Interface

Public Interface IVBSAXAttributes
End Interface

Public Interface IVBSAXContentHandler
    WriteOnly Property documentLocator As IVBSAXLocator
    Sub startDocument()
    Sub endDocument()
    Sub startPrefixMapping(ByRef strPrefix As String, ByRef strURI As String)
    Sub endPrefixMapping(ByRef strPrefix As String)
    Sub startElement(ByRef strNamespaceURI As String, ByRef strLocalName As String, ByRef strQName As String, ByVal oAttributes As IVBSAXAttributes)
    Sub endElement(ByRef strNamespaceURI As String, ByRef strLocalName As String, ByRef strQName As String)
    Sub characters(ByRef strChars As String)
    Sub ignorableWhitespace(ByRef strChars As String)
    Sub processingInstruction(ByRef strTarget As String, ByRef strData As String)
    Sub skippedEntity(ByRef strName As String)
End Interface

Public Interface IMXReaderControl
End Interface

Public Interface SAXXMLReader30
    Property contentHandler As IVBSAXContentHandler
    Sub parse(Optional ByVal varInput As Object = Nothing)
End Interface

Public Class SAXXMLReader30Class
    Implements SAXXMLReader30, IMXReaderControl

    Public Property contentHandler As IVBSAXContentHandler Implements SAXXMLReader30.contentHandler

    Public Sub parse(Optional ByVal varInput As Object = Nothing) Implements SAXXMLReader30.parse
        Dim h As IVBSAXContentHandler = contentHandler
        Dim settings As New XmlReaderSettings With {.DtdProcessing = DtdProcessing.Prohibit, .XmlResolver = Nothing}
        Using r As XmlReader = XmlReader.Create(New StringReader(CStr(varInput)), settings)
            h.startDocument()
            Dim text As String = Nothing
            While r.Read()
                Dim ns As String = r.NamespaceURI, local As String = r.LocalName, qn As String = r.Name
                Select Case r.NodeType
                    Case XmlNodeType.Element
                        Flush(h, text)
                        Dim empty As Boolean = r.IsEmptyElement
                        h.startElement(ns, local, qn, New Attributes())
                        If empty Then h.endElement(ns, local, qn)
                    Case XmlNodeType.Text, XmlNodeType.CDATA, XmlNodeType.SignificantWhitespace
                        text &= r.Value
                    Case XmlNodeType.Whitespace
                        Dim ws As String = r.Value
                        h.ignorableWhitespace(ws)
                    Case XmlNodeType.EndElement
                        Flush(h, text)
                        h.endElement(ns, local, qn)
                    Case XmlNodeType.ProcessingInstruction
                        Dim v As String = r.Value
                        h.processingInstruction(qn, v)
                End Select
            End While
            h.endDocument()
        End Using
    End Sub

    Private Shared Sub Flush(ByVal h As IVBSAXContentHandler, ByRef text As String)
        If text IsNot Nothing Then
            Dim t As String = text
            text = Nothing
            h.characters(t)
        End If
    End Sub

    Private Class Attributes
        Implements IVBSAXAttributes
    End Class
End Class
