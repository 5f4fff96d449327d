' A stand-in for the OutlookModel COM library and Outlook's MAPI store: the items, their
' attachments and recipients. Display and Send write one line to standard output, which stands
' for Outlook's window and its outbox.

''' <summary>
''' A message. Every item is one; contacts, appointments and tasks are its subclasses.
''' </summary>
Public Class RDOMailClass

    Public Property EntryID As String = Guid.NewGuid.ToString("N").ToUpper
    Public Property MessageClass As String = "IPM.Note"
    Public Property Subject As String = ""
    Public Property Body As String = ""
    Public Property Categories As String = ""
    Public Property Importance As Integer = 1
    Public Property Sensitivity As Integer
    Public Property CreationTime As Date = Now
    Public Property ReceivedTime As Date = Now
    Public Property SenderEmailAddress As String = ""
    Public Property SenderName As String = ""
    Public Property Sent As Boolean
    Public ReadOnly Property Attachments As New RDOAttachments
    Public ReadOnly Property Recipients As New RDORecipients
    Friend ReadOnly FieldValues As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' A new item of the type that the message class names.
    ''' </summary>
    Friend Shared Function Create(ByVal sMessageClass As String) As RDOMailClass
        Dim oItem As RDOMailClass
        Select Case True
            Case sMessageClass.StartsWith("IPM.Contact", StringComparison.OrdinalIgnoreCase) : oItem = New RDOContactItem
            Case sMessageClass.StartsWith("IPM.Appointment", StringComparison.OrdinalIgnoreCase) : oItem = New RDOAppointmentItem
            Case sMessageClass.StartsWith("IPM.Task", StringComparison.OrdinalIgnoreCase) : oItem = New RDOTaskItem
            Case Else : oItem = New RDOMailClass
        End Select
        oItem.MessageClass = sMessageClass
        Return oItem
    End Function

    ''' <summary>
    ''' A named property, such as "http://schemas.microsoft.com/mapi/id/{...}/8084001F"; Nothing
    ''' when the item does not hold it.
    ''' </summary>
    Public ReadOnly Property Fields(ByVal Name As String) As Object
        Get
            Dim sValue As String = Nothing
            FieldValues.TryGetValue(Name, sValue)
            Return sValue
        End Get
    End Property

    Protected Overridable ReadOnly Property Caption As String
        Get
            Return Subject
        End Get
    End Property

    Protected Overridable ReadOnly Property Details As String
        Get
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Shows the item: one line with its class, subject or name, recipients and phone numbers.
    ''' </summary>
    Public Sub Display()
        Console.WriteLine("Display: " & MessageClass & " | " & Caption & " | To: " & Recipients.ToString & " | " & Details)
    End Sub

    ''' <summary>
    ''' Sends the item once every recipient is resolved, marking it sent now.
    ''' </summary>
    Public Sub Send()
        For Each oRecipient As RDORecipient In Recipients
            If Not oRecipient.Resolved Then Throw New COMException("Could not resolve the recipient """ & oRecipient.Name & """")
        Next
        Sent = True
        ReceivedTime = Now
        Console.WriteLine("Send: " & Subject & " | To: " & Recipients.ToString)
    End Sub

End Class

Public Class RDOContactItem : Inherits RDOMailClass

    Public Property FullName As String = ""
    Public Property CompanyName As String = ""
    Public Property Department As String = ""
    Public Property JobTitle As String = ""
    Public Property AssistantName As String = ""
    Public Property PrimaryTelephoneNumber As String = ""
    Public Property BusinessTelephoneNumber As String = ""
    Public Property Business2TelephoneNumber As String = ""
    Public Property HomeTelephoneNumber As String = ""
    Public Property Home2TelephoneNumber As String = ""
    Public Property MobileTelephoneNumber As String = ""
    Public Property OtherTelephoneNumber As String = ""
    Public Property BusinessFaxNumber As String = ""
    Public Property BusinessAddressStreet As String = ""
    Public Property BusinessAddressCity As String = ""
    Public Property BusinessAddressState As String = ""
    Public Property BusinessAddressPostalCode As String = ""
    Public Property BusinessAddressCountry As String = ""
    Public Property WebPage As String = ""
    Public Property Email1Address As String = ""
    Public Property Email2Address As String = ""
    Public Property Email3Address As String = ""

    Protected Overrides ReadOnly Property Caption As String
        Get
            Return FullName
        End Get
    End Property

    Protected Overrides ReadOnly Property Details As String
        Get
            Return Join({PrimaryTelephoneNumber, BusinessTelephoneNumber, Business2TelephoneNumber, HomeTelephoneNumber,
                         Home2TelephoneNumber, MobileTelephoneNumber, OtherTelephoneNumber}.Where(Function(s) Len(s) > 0).ToArray, ", ")
        End Get
    End Property

End Class

Public Class RDOAppointmentItem : Inherits RDOMailClass

    Public Property Start As Date
    Public Property [End] As Date
    Public Property AllDayEvent As Boolean
    Public Property BusyStatus As rdoBusyStatus = rdoBusyStatus.olBusy
    Public Property Location As String = ""

    ''' <summary>
    ''' Minutes from Start to End.
    ''' </summary>
    Public ReadOnly Property Duration As Integer
        Get
            Return CInt(DateDiff(DateInterval.Minute, Start, [End]))
        End Get
    End Property

End Class

Public Class RDOTaskItem : Inherits RDOMailClass
    Public Property DueDate As Date
    Public Property StartDate As Date
End Class

Public Class RDOAttachments : Inherits RDOCollection(Of RDOAttachment)
End Class

Public Class RDOAttachment

    Public Property DisplayName As String = ""
    Friend Data As Byte()

    Public Sub SaveAsFile(ByVal Path As String)
        File.WriteAllBytes(Path, Data)
    End Sub

End Class

Public Class RDORecipients : Inherits RDOCollection(Of RDORecipient)

    Public Function Add(ByVal Name As String) As RDORecipient
        Dim oRecipient As New RDORecipient With {.Name = Name}
        List.Add(oRecipient)
        Return oRecipient
    End Function

    ''' <summary>
    ''' Resolves every recipient that can be; True when all are.
    ''' </summary>
    Public Function ResolveAll() As Boolean
        For Each oRecipient As RDORecipient In List
            oRecipient.Resolved = InStr(oRecipient.Name, "@") > 0
        Next
        Return List.TrueForAll(Function(o) o.Resolved)
    End Function

    Public Overrides Function ToString() As String
        Return Join(List.Select(Function(o) o.Name).ToArray, "; ")
    End Function

End Class

''' <summary>
''' A recipient: an address that holds "@" resolves, anything else does not.
''' </summary>
Public Class RDORecipient

    Public Property Name As String
    Public Property Resolved As Boolean

    Public Sub Resolve()
        Resolved = InStr(Name, "@") > 0
        If Not Resolved Then Throw New COMException("Could not resolve the recipient """ & Name & """")
    End Sub

End Class
