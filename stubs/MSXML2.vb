' A plain stand-in for the COM XML parser (MSXML2) the program reads its data and levels with:
' each call is handed on to System.Xml, with real XPath.
Imports System.Collections.Generic
Imports System.IO
Imports System.Xml

Namespace MSXML2

#Region "Nodes"
    ''' <summary>A node of a loaded document: an element, an attribute or the document itself.</summary>
    Public Class IXMLDOMNode
        Protected xNode As XmlNode

        Friend Shared Function Wrap(ByVal xFound As XmlNode) As IXMLDOMNode
            If xFound Is Nothing Then Return Nothing
            Dim xnNew As New IXMLDOMNode
            xnNew.xNode = xFound
            Return xnNew
        End Function

        ''' <summary>The text of the node and all below it.</summary>
        Public ReadOnly Property text As String
            Get
                Return xNode.InnerText
            End Get
        End Property

        Public ReadOnly Property attributes As IXMLDOMNamedNodeMap
            Get
                Return New IXMLDOMNamedNodeMap(xNode.Attributes)
            End Get
        End Property

        ''' <summary>The first node the XPath query finds, or Nothing when there is none.</summary>
        Public Function selectSingleNode(ByVal szQuery As String) As IXMLDOMNode
            Return Wrap(xNode.SelectSingleNode(szQuery))
        End Function

        Public Function selectNodes(ByVal szQuery As String) As IXMLDOMNodeList
            Return New IXMLDOMNodeList(xNode.SelectNodes(szQuery))
        End Function
    End Class

    Public Class IXMLDOMNodeList
        Private xList As XmlNodeList

        Friend Sub New(ByVal xFound As XmlNodeList)
            xList = xFound
        End Sub

        Public ReadOnly Property length As Integer
            Get
                Return xList.Count
            End Get
        End Property

        ''' <summary>For Each walks the nodes in document order.</summary>
        Public Iterator Function GetEnumerator() As IEnumerator(Of IXMLDOMNode)
            For Each xItem As XmlNode In xList
                Yield IXMLDOMNode.Wrap(xItem)
            Next
        End Function
    End Class

    Public Class IXMLDOMNamedNodeMap
        Private xAttrs As XmlAttributeCollection

        Friend Sub New(ByVal xFound As XmlAttributeCollection)
            xAttrs = xFound
        End Sub

        ''' <summary>The attribute of that name, or Nothing when the node has none.</summary>
        Public Function getNamedItem(ByVal szName As String) As IXMLDOMNode
            Return IXMLDOMNode.Wrap(xAttrs(szName))
        End Function
    End Class
#End Region

#Region "Documents"
    Public Class DOMDocument
        Inherits IXMLDOMNode

        Public Property async As Boolean
        Public Property resolveExternals As Boolean

        Public Sub New()
            xNode = New XmlDocument
        End Sub

        ''' <summary>Reads the file (backslashes in the path are turned into this system's separator); False when it cannot be read or parsed.</summary>
        Public Function load(ByVal szPath As String) As Boolean
            Dim xDoc As New XmlDocument
            xNode = xDoc
            If resolveExternals = False Then xDoc.XmlResolver = Nothing
            Try
                xDoc.Load(szPath.Replace("\"c, Path.DirectorySeparatorChar))
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function
    End Class

    Public Class DOMDocumentClass
        Inherits DOMDocument
    End Class
#End Region

End Namespace
