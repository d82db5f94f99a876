' Stand-in for MSXML2 (Microsoft XML, the COM DOM library): IXMLDOMNode with childNodes, attributes
' and text, as a thin wrapper over System.Xml. Child lists hold elements only (no whitespace,
' comment or text nodes), so that `childNodes.item(i).attributes.item(k).text` reads the k-th
' attribute of the i-th child element.
Imports System.Xml

Namespace MSXML2

    ''' <summary>An element or attribute of a config document.</summary>
    Public Class IXMLDOMNode
        Private ReadOnly m_node As XmlNode

        Friend Sub New(ByVal node As XmlNode)
            m_node = node
        End Sub

        ''' <summary>The System.Xml node behind this one.</summary>
        Friend ReadOnly Property Node As XmlNode
            Get
                Return m_node
            End Get
        End Property

        ''' <summary>The child elements, in document order.</summary>
        Public ReadOnly Property childNodes As IXMLDOMNodeList
            Get
                Dim nodes As New List(Of XmlNode)
                For Each child As XmlNode In m_node.ChildNodes
                    If child.NodeType = XmlNodeType.Element Then nodes.Add(child)
                Next
                Return New IXMLDOMNodeList(nodes)
            End Get
        End Property

        ''' <summary>The attributes, by position in document order.</summary>
        Public ReadOnly Property attributes As IXMLDOMNamedNodeMap
            Get
                Dim nodes As New List(Of XmlNode)
                If m_node.Attributes IsNot Nothing Then
                    For Each attr As XmlAttribute In m_node.Attributes
                        nodes.Add(attr)
                    Next
                End If
                Return New IXMLDOMNamedNodeMap(nodes)
            End Get
        End Property

        ''' <summary>The text of the node (an attribute's value, an element's inner text).</summary>
        Public ReadOnly Property text As String
            Get
                Return m_node.InnerText
            End Get
        End Property
    End Class

    ''' <summary>A list of child elements (or, as IXMLDOMNamedNodeMap, of attributes).</summary>
    Public Class IXMLDOMNodeList
        Private ReadOnly m_nodes As List(Of XmlNode)

        Friend Sub New(ByVal nodes As List(Of XmlNode))
            m_nodes = nodes
        End Sub

        Public ReadOnly Property length As Integer
            Get
                Return m_nodes.Count
            End Get
        End Property

        ''' <summary>The i-th node (0-based), or Nothing past the end.</summary>
        Public Function item(ByVal index As Integer) As IXMLDOMNode
            If index < 0 OrElse index >= m_nodes.Count Then Return Nothing
            Return New IXMLDOMNode(m_nodes(index))
        End Function
    End Class

    ''' <summary>The attributes of an element, by position.</summary>
    Public Class IXMLDOMNamedNodeMap
        Inherits IXMLDOMNodeList

        Friend Sub New(ByVal nodes As List(Of XmlNode))
            MyBase.New(nodes)
        End Sub
    End Class

End Namespace
