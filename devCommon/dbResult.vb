''' <summary>
''' The answer of a server call: a status (SUCCESS, FAILURE, PENDING, IGNORE), a code, a message and
''' a packet. It crosses the remoting channel by value, so the packet travels as its XML text.
''' </summary>
<Serializable()>
Public Class dbResult

    Public ReadOnly Property Status As String
    Public ReadOnly Property Code As String
    Public ReadOnly Property Message As String
    Private ReadOnly m_Packet As String

    Public Sub New(ByVal sStatus As String, Optional ByVal sCode As String = "", Optional ByVal sMessage As String = "")
        Status = sStatus
        Code = sCode
        Message = sMessage
    End Sub

    Public Sub New(ByVal sStatus As String, ByVal oPacket As dbPacket)
        Me.New(sStatus)
        If oPacket IsNot Nothing Then m_Packet = oPacket.OuterXml
    End Sub

    Public ReadOnly Property Packet As dbPacket
        Get
            Return UCDatabase.StringToPacket(m_Packet)
        End Get
    End Property

    ''' <summary>
    ''' One Result element holding Status, Code, Message and the packet.
    ''' </summary>
    Public ReadOnly Property OuterXml As String
        Get
            Dim rd As New dbPacket("Result")
            rd.Value("Status") = Status
            rd.Value("Code") = Code
            rd.Value("Message") = Message
            rd.Append(Packet)
            Return rd.OuterXml
        End Get
    End Property

End Class
