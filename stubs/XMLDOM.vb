' Stand-in for the MSXML DOM object (ProgId Microsoft.XMLDOM), a Windows COM object that is not
' to be had here. CreateObject("microsoft.XMLDOM") makes this class. It has only the members that
' loadData calls and parses the file for real with System.Xml.
<Runtime.InteropServices.ProgId("Microsoft.XMLDOM")>
Public Class XMLDOM
    Private ReadOnly doc As New Xml.XmlDocument()

    ''' <summary>False keeps external DTDs and entities from being fetched.</summary>
    Public WriteOnly Property resolveExternals As Boolean
        Set(ByVal value As Boolean)
            doc.XmlResolver = If(value, New Xml.XmlUrlResolver(), Nothing)
        End Set
    End Property

    Public Sub Load(ByVal path As String)
        doc.Load(path)
    End Sub

    Public Function getElementsByTagName(ByVal name As String) As List(Of XMLDOMNode)
        Return doc.GetElementsByTagName(name).Cast(Of Xml.XmlNode)().Select(Function(n) New XMLDOMNode(n)).ToList()
    End Function
End Class

''' <summary>An element or attribute of XMLDOM.</summary>
Public Class XMLDOMNode
    Private ReadOnly node As Xml.XmlNode

    Public Sub New(ByVal node As Xml.XmlNode)
        Me.node = node
    End Sub

    Public ReadOnly Property Text As String
        Get
            Return node.InnerText
        End Get
    End Property

    ''' <summary>The i-th attribute, in document order.</summary>
    Public ReadOnly Property Attributes(ByVal i As Integer) As XMLDOMNode
        Get
            Return New XMLDOMNode(node.Attributes(i))
        End Get
    End Property

    Public ReadOnly Property NodeValue As String
        Get
            Return node.Value
        End Get
    End Property
End Class
