' Stand-in for the MSXML2 COM library (Microsoft XML 3.0), which is not to be had here: the DOM
' members that 007's StoreSettings and StoreTriggerSettings call (DOMDocument.loadXML, firstChild,
' selectSingleNode, parseError; nodes' childNodes, baseName, nodeName, text), over System.Xml.
' As in MSXML, whitespace-only text between elements is not kept.
Imports System.Xml

Public Class DOMDocument
    Private ReadOnly doc As New XmlDocument With {.XmlResolver = Nothing, .PreserveWhitespace = False}
    Private ReadOnly err As New IXMLDOMParseError

    Public Function loadXML(ByVal bstrXML As String) As Boolean
        Try
            doc.LoadXml(bstrXML)
            err.errorCode = 0 : err.reason = ""
            Return True
        Catch ex As XmlException
            doc.RemoveAll()
            err.errorCode = -1072896760 : err.reason = ex.Message
            Return False
        End Try
    End Function

    Public ReadOnly Property firstChild As IXMLDOMElement
        Get
            Return IXMLDOMElement.Wrap(doc.FirstChild)
        End Get
    End Property

    Public Function selectSingleNode(ByVal queryString As String) As IXMLDOMElement
        Return IXMLDOMElement.Wrap(doc.SelectSingleNode(queryString))
    End Function

    Public ReadOnly Property parseError As IXMLDOMParseError
        Get
            Return err
        End Get
    End Property
End Class

Public Class IXMLDOMParseError
    Public Property errorCode As Integer
    Public Property reason As String = ""
End Class

''' <summary>A node of the document (element or text), named after the interface the callers declare.</summary>
Public Class IXMLDOMElement
    Private ReadOnly node As XmlNode

    Private Sub New(ByVal n As XmlNode)
        node = n
    End Sub

    Friend Shared Function Wrap(ByVal n As XmlNode) As IXMLDOMElement
        If n Is Nothing Then Return Nothing
        Return New IXMLDOMElement(n)
    End Function

    Public ReadOnly Property nodeName As String
        Get
            Return node.Name
        End Get
    End Property

    Public ReadOnly Property baseName As String
        Get
            Return node.LocalName
        End Get
    End Property

    Public ReadOnly Property text As String
        Get
            Return node.InnerText
        End Get
    End Property

    Public ReadOnly Property childNodes As IXMLDOMNodeList
        Get
            Return New IXMLDOMNodeList(node.ChildNodes)
        End Get
    End Property
End Class

Public Class IXMLDOMNodeList
    Implements IEnumerable
    Private ReadOnly list As XmlNodeList

    Friend Sub New(ByVal l As XmlNodeList)
        list = l
    End Sub

    Public ReadOnly Property length As Integer
        Get
            Return list.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal index As Integer) As IXMLDOMElement
        Get
            Return IXMLDOMElement.Wrap(list.Item(index))
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Dim items As New List(Of IXMLDOMElement)
        For Each n As XmlNode In list
            items.Add(IXMLDOMElement.Wrap(n))
        Next
        Return items.GetEnumerator()
    End Function
End Class
