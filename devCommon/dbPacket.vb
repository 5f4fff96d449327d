''' <summary>
''' A named XML element. Its child elements hold named values, and a path such as "A\B" reaches
''' a nested child.
''' </summary>
Public Class dbPacket

    Private m_Node As XmlElement

    Public Sub New()
        Me.New("Packet")
    End Sub

    Public Sub New(ByVal sName As String)
        m_Node = New XmlDocument().CreateElement(sName)
    End Sub

    ''' <summary>
    ''' sValue is "Name=Value", as in New dbPacket("Packet", "Eof=1").
    ''' </summary>
    Public Sub New(ByVal sName As String, ByVal sValue As String)
        Me.New(sName)
        Dim iPos As Integer = InStr(sValue, "=")
        Value(Left(sValue, iPos - 1)) = Mid(sValue, iPos + 1)
    End Sub

    Friend Sub New(ByVal oNode As XmlElement)
        m_Node = oNode
    End Sub

    ''' <summary>
    ''' Reading gives the child's text, or vDefault when the child is missing or empty. Writing
    ''' creates the child when it is missing; vDefault is not used then.
    ''' </summary>
    Public Property Value(ByVal sName As String, Optional ByVal vDefault As Object = "") As String
        Get
            Dim oNode As XmlElement = Find(sName, False)
            If oNode Is Nothing OrElse oNode.InnerText.Length = 0 Then Return CStr(vDefault)
            Return oNode.InnerText
        End Get
        Set(ByVal value As String)
            Find(sName, True).InnerText = value
        End Set
    End Property

    ''' <summary>
    ''' The child packet named sName, created when bCreate is set; otherwise Nothing when missing.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal sName As String, Optional ByVal bCreate As Boolean = False) As dbPacket
        Get
            Dim oNode As XmlElement = Find(sName, bCreate)
            If oNode Is Nothing Then Return Nothing
            Return New dbPacket(oNode)
        End Get
    End Property

    Private Function Find(ByVal sPath As String, ByVal bCreate As Boolean) As XmlElement
        Dim oNode As XmlElement = m_Node
        Dim oChild As XmlElement
        For Each sName As String In Split(sPath, "\")
            oChild = oNode(sName)
            If oChild Is Nothing Then
                If Not bCreate Then Return Nothing
                oChild = oNode.AppendChild(m_Node.OwnerDocument.CreateElement(sName))
            End If
            oNode = oChild
        Next
        Return oNode
    End Function

    ''' <summary>
    ''' Appends a copy of oPacket as the last child. Nothing appends nothing.
    ''' </summary>
    Public Sub Append(ByVal oPacket As dbPacket)
        If oPacket Is Nothing Then Return
        m_Node.AppendChild(m_Node.OwnerDocument.ImportNode(oPacket.m_Node, True))
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return SubPackets.Count
        End Get
    End Property

    Public ReadOnly Property SubPackets As List(Of dbPacket)
        Get
            Dim oList As New List(Of dbPacket)
            For Each oNode As XmlNode In m_Node.ChildNodes
                If TypeOf oNode Is XmlElement Then oList.Add(New dbPacket(CType(oNode, XmlElement)))
            Next
            Return oList
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return m_Node.Name
        End Get
    End Property

    Public Property InnerText As String
        Get
            Return m_Node.InnerText
        End Get
        Set(ByVal value As String)
            m_Node.InnerText = value
        End Set
    End Property

    Public Overrides Function ToString() As String
        Return m_Node.InnerText
    End Function

    Public ReadOnly Property OuterXml As String
        Get
            Return m_Node.OuterXml
        End Get
    End Property

    Public ReadOnly Property Id As String
        Get
            Return Value("Id")
        End Get
    End Property

    ''' <summary>
    ''' True when the packet holds any content.
    ''' </summary>
    Public ReadOnly Property Valid As Boolean
        Get
            Return m_Node.HasChildNodes
        End Get
    End Property

    ''' <summary>
    ''' The packet as indented XML, for log output.
    ''' </summary>
    Public Function DebugOutput() As String
        Dim oText As New IO.StringWriter
        Dim oWriter As New XmlTextWriter(oText)
        oWriter.Formatting = Formatting.Indented
        m_Node.WriteTo(oWriter)
        Return oText.ToString
    End Function

    ''' <summary>
    ''' Orders the children by the value of sField: as dates when both values are dates, such as
    ''' the dates written through Value, otherwise as text.
    ''' </summary>
    Public Sub Sort(ByVal sField As String, ByVal bAscending As Boolean)
        Dim oList As List(Of dbPacket) = SubPackets
        oList.Sort(Function(a As dbPacket, b As dbPacket)
                       Dim sA As String = a.Value(sField)
                       Dim sB As String = b.Value(sField)
                       Dim iResult As Integer
                       If IsDate(sA) And IsDate(sB) Then
                           iResult = Date.Compare(CDate(sA), CDate(sB))
                       Else
                           iResult = String.Compare(sA, sB, StringComparison.OrdinalIgnoreCase)
                       End If
                       Return If(bAscending, iResult, -iResult)
                   End Function)
        For Each oPacket As dbPacket In oList
            m_Node.AppendChild(oPacket.m_Node)
        Next
    End Sub

    ''' <summary>
    ''' True when sXml is this packet's XML.
    ''' </summary>
    Public Overloads Function Equals(ByVal sXml As String) As Boolean
        Dim oPacket As dbPacket = UCDatabase.StringToPacket(sXml)
        Return oPacket IsNot Nothing AndAlso oPacket.OuterXml = OuterXml
    End Function

End Class

Public Class UCDatabase

    ''' <summary>
    ''' The packet of the text's root element; Nothing for empty or malformed text.
    ''' </summary>
    Public Shared Function StringToPacket(ByVal sXml As String) As dbPacket
        If Len(sXml) = 0 Then Return Nothing
        Dim oDoc As New XmlDocument
        Try
            oDoc.LoadXml(sXml)
        Catch ex As XmlException
            Return Nothing
        End Try
        Return New dbPacket(oDoc.DocumentElement)
    End Function

End Class
