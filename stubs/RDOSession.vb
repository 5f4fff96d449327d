' A stand-in for the OutlookModel COM library and Outlook's MAPI store, which these machines lack.
' The session reads its mailbox (profiles, stores, folders, items, address book) from an XML file.

Public Enum rdoDefaultFolders
    olFolderInbox = 6
    olFolderCalendar = 9
    olFolderContacts = 10
    olFolderTasks = 13
End Enum

Public Enum rdoBusyStatus
    olFree = 0
    olTentative = 1
    olBusy = 2
    olOutOfOffice = 3
    olWorkingElsewhere = 4
End Enum

Public Enum rdoFolderKind
    fkGeneric = 1
    fkSearch = 2
End Enum

''' <summary>
''' A MAPI session over one profile of the mailbox file.
''' </summary>
<ProgId("OutlookModel.rdoSession")>
Public Class RDOSession

    Private m_Profile As MailProfile

    Public ReadOnly Property Profiles As RDOProfiles
        Get
            Dim oProfiles As New RDOProfiles
            For Each oProfile As MailProfile In Mailbox.Profiles
                oProfiles.List.Add(oProfile.Name)
            Next
            Return oProfiles
        End Get
    End Property

    ''' <summary>
    ''' Password, ShowDialog and NewSession are ignored in this stub. An empty ProfileName matches
    ''' only a profile whose Name attribute is empty; otherwise the stub throws. The library's Logon
    ''' instead uses the default profile when no name is given.
    ''' </summary>
    Public Sub Logon(Optional ByVal ProfileName As String = "", Optional ByVal Password As Object = Nothing,
                     Optional ByVal ShowDialog As Boolean = True, Optional ByVal NewSession As Boolean = True)
        m_Profile = Mailbox.Profiles.Find(Function(o) String.Equals(o.Name, ProfileName, StringComparison.OrdinalIgnoreCase))
        If m_Profile Is Nothing Then Throw New COMException("Profile """ & ProfileName & """ was not found")
    End Sub

    ''' <summary>
    ''' The session drops, as when its store goes away, once the mailbox file is removed.
    ''' </summary>
    Public ReadOnly Property LoggedOn As Boolean
        Get
            Return m_Profile IsNot Nothing AndAlso File.Exists(Mailbox.FilePath)
        End Get
    End Property

    Public Sub Logoff()
        m_Profile = Nothing
    End Sub

    Public ReadOnly Property Stores As RDOStores
        Get
            Return New RDOStores(m_Profile.Stores)
        End Get
    End Property

    ''' <summary>
    ''' The default folder of that kind in the profile's default store; Nothing when it has none.
    ''' </summary>
    Public Function GetDefaultFolder(ByVal FolderType As rdoDefaultFolders) As RDOFolder
        Dim oStore As RDOStore = m_Profile.Stores.Find(Function(o) o.IsDefault)
        If oStore Is Nothing Then Return Nothing
        Return oStore.RootFolder.FindFolder(Function(o) o.IsDefault AndAlso o.DefaultKind = FolderType)
    End Function

    Public Function GetItemFromID(ByVal EntryID As String) As Object
        Return GetMessageFromID(EntryID)
    End Function

    Public Function GetMessageFromID(ByVal EntryID As String) As RDOMailClass
        For Each oStore As RDOStore In m_Profile.Stores
            Dim oItem As RDOMailClass = oStore.RootFolder.FindItem(EntryID)
            If oItem IsNot Nothing Then Return oItem
        Next
        Throw New COMException("No item has the entry id """ & EntryID & """")
    End Function

    Public ReadOnly Property AddressBook As RDOAddressBook
        Get
            Return New RDOAddressBook(m_Profile)
        End Get
    End Property

End Class

Public Class RDOProfiles : Inherits RDOCollection(Of String)
End Class

Public Class RDOAddressBook

    Private ReadOnly m_Profile As MailProfile

    Friend Sub New(ByVal oProfile As MailProfile)
        m_Profile = oProfile
    End Sub

    Public ReadOnly Property GAL As RDOAddressList
        Get
            Return New RDOAddressList(m_Profile)
        End Get
    End Property

End Class

Public Class RDOAddressList

    Private ReadOnly m_Profile As MailProfile

    Friend Sub New(ByVal oProfile As MailProfile)
        m_Profile = oProfile
    End Sub

    Public ReadOnly Property AddressEntries As RDOAddressEntries
        Get
            Return New RDOAddressEntries(m_Profile.GAL)
        End Get
    End Property

End Class

Public Class RDOAddressEntries : Inherits RDOCollection(Of RDOAddressEntry)
    Friend Sub New(ByVal oList As List(Of RDOAddressEntry))
        MyBase.New(oList)
    End Sub
End Class

Public Class RDOAddressEntry
    Public Property EntryID As String = Guid.NewGuid.ToString("N").ToUpper
    Public Property Name As String = ""
    Public Property Address As String = ""
    Public Property SMTPAddress As String = ""
    Public Property CompanyName As String = ""
    Public Property Department As String = ""
    Public Property JobTitle As String = ""
    Public Property AssistantName As String = ""
    Public Property Comments As String = ""
    Public Property BusinessTelephoneNumber As String = ""
    Public Property MobileTelephoneNumber As String = ""
    Public Property StreetAddress As String = ""
    Public Property City As String = ""
    Public Property StateOrProvince As String = ""
    Public Property PostalCode As String = ""
End Class

''' <summary>
''' A 1-based collection, as the COM library's collections are. Collections share the list of
''' their owner, so what one session adds the others see, but each keeps its own GetFirst and
''' GetNext place.
''' </summary>
Public Class RDOCollection(Of T)
    Implements IEnumerable

    Friend ReadOnly List As List(Of T)
    Private m_Next As Integer

    Friend Sub New()
        Me.New(New List(Of T))
    End Sub

    Friend Sub New(ByVal oList As List(Of T))
        List = oList
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return List.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Index As Integer) As T
        Get
            Return List(Index - 1)
        End Get
    End Property

    Public Function GetFirst() As T
        m_Next = 0
        Return GetNext()
    End Function

    Public Function GetNext() As T
        m_Next += 1
        If m_Next > List.Count Then Return Nothing
        Return List(m_Next - 1)
    End Function

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return List.GetEnumerator
    End Function

End Class

Friend Class MailProfile
    Friend Name As String
    Friend ReadOnly Stores As New List(Of RDOStore)
    Friend ReadOnly GAL As New List(Of RDOAddressEntry)
End Class

''' <summary>
''' The mailbox file, read once a process: the path in OUTLOOKMODEL_MAILBOX, else mailbox.xml
''' beside this assembly. Nothing is written back.
''' </summary>
Friend Module Mailbox

    Private m_Profiles As List(Of MailProfile)

    Friend ReadOnly Property Profiles As List(Of MailProfile)
        Get
            SyncLock GetType(Mailbox)
                If m_Profiles Is Nothing Then m_Profiles = Load()
                Return m_Profiles
            End SyncLock
        End Get
    End Property

    Friend Function FilePath() As String
        FilePath = Environment.GetEnvironmentVariable("OUTLOOKMODEL_MAILBOX")
        If Len(FilePath) = 0 Then FilePath = Path.Combine(Path.GetDirectoryName(GetType(Mailbox).Assembly.Location), "mailbox.xml")
    End Function

    Private Function Load() As List(Of MailProfile)
        Dim oDoc As New XmlDocument
        oDoc.Load(FilePath)

        Dim oProfiles As New List(Of MailProfile)
        For Each oProfileNode As XmlElement In oDoc.DocumentElement.SelectNodes("Profile")
            Dim oProfile As New MailProfile With {.Name = oProfileNode.GetAttribute("Name")}
            For Each oNode As XmlElement In oProfileNode.SelectNodes("Store")
                Dim oStore As New RDOStore With {.Name = oNode.GetAttribute("Name"), .IsDefault = oNode.GetAttribute("Default") = "1"}
                oStore.RootFolder = LoadFolder(oNode("Folder"), oStore, Nothing)
                oProfile.Stores.Add(oStore)
            Next
            For Each oNode As XmlElement In oProfileNode.SelectNodes("GAL/Entry")
                oProfile.GAL.Add(SetProperties(New RDOAddressEntry, oNode))
            Next
            oProfiles.Add(oProfile)
        Next
        Return oProfiles
    End Function

    Private Function LoadFolder(ByVal oNode As XmlElement, ByVal oStore As RDOStore, ByVal oParent As RDOFolder) As RDOFolder
        Dim oFolder As New RDOFolder With {.Name = oNode.GetAttribute("Name"), .Store = oStore, .Parent = oParent,
            .IsDefault = oNode.GetAttribute("Default") = "1"}
        If oNode.HasAttribute("Class") Then oFolder.DefaultMessageClass = oNode.GetAttribute("Class")
        If oNode.GetAttribute("Search") = "1" Then oFolder.FolderKind = rdoFolderKind.fkSearch
        For Each oChild As XmlElement In oNode.SelectNodes("Folder")
            oFolder.FolderList.Add(LoadFolder(oChild, oStore, oFolder))
        Next
        For Each oChild As XmlElement In oNode.SelectNodes("Item")
            Dim sClass As String = oChild.GetAttribute("MessageClass")
            Dim oItem As RDOMailClass = SetProperties(RDOMailClass.Create(If(sClass = "", oFolder.DefaultMessageClass, sClass)), oChild)
            For Each oField As XmlElement In oChild.SelectNodes("Field")
                oItem.FieldValues(oField.GetAttribute("Name")) = oField.InnerText
            Next
            For Each oAttach As XmlElement In oChild.SelectNodes("Attachment")
                oItem.Attachments.List.Add(New RDOAttachment With {.DisplayName = oAttach.GetAttribute("Name"),
                    .Data = Convert.FromBase64String(oAttach.InnerText)})
            Next
            oFolder.ItemList.Add(oItem)
        Next
        Return oFolder
    End Function

    ''' <summary>
    ''' Sets each property named by an attribute of the node to the attribute's value: dates in
    ''' the invariant culture, booleans as 1 or true, enums by name or number.
    ''' </summary>
    Private Function SetProperties(Of T)(ByVal oObject As T, ByVal oNode As XmlElement) As T
        For Each oAttr As XmlAttribute In oNode.Attributes
            Dim oProperty As PropertyInfo = oObject.GetType.GetProperty(oAttr.Name)
            If oProperty Is Nothing OrElse Not oProperty.CanWrite Then Throw New XmlException("Unknown property " & oAttr.Name & " in the mailbox")
            Dim oType As Type = oProperty.PropertyType
            Dim sText As String = oAttr.Value
            Dim oValue As Object
            If oType Is GetType(Date) Then
                oValue = Date.Parse(sText, CultureInfo.InvariantCulture)
            ElseIf oType Is GetType(Boolean) Then
                oValue = sText = "1" OrElse String.Equals(sText, "true", StringComparison.OrdinalIgnoreCase)
            ElseIf oType.IsEnum Then
                oValue = [Enum].Parse(oType, sText, True)
            Else
                oValue = Convert.ChangeType(sText, oType, CultureInfo.InvariantCulture)
            End If
            oProperty.SetValue(oObject, oValue, Nothing)
        Next
        Return oObject
    End Function

End Module
