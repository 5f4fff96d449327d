' A stand-in for the OutlookModel COM library and Outlook's MAPI store: stores, folders and the
' items collection with its Restrict filter.

Public Class RDOStores : Inherits RDOCollection(Of RDOStore)

    Friend Sub New(ByVal oList As List(Of RDOStore))
        MyBase.New(oList)
    End Sub

    Default Public Overloads ReadOnly Property Item(ByVal Name As String) As RDOStore
        Get
            Dim oStore As RDOStore = List.Find(Function(o) String.Equals(o.Name, Name, StringComparison.OrdinalIgnoreCase))
            If oStore Is Nothing Then Throw New COMException("Store """ & Name & """ was not found")
            Return oStore
        End Get
    End Property

End Class

Public Class RDOStore
    Public Property Name As String
    Public Property RootFolder As RDOFolder
    Friend IsDefault As Boolean
End Class

Public Class RDOFolders : Inherits RDOCollection(Of RDOFolder)
    Friend Sub New(ByVal oList As List(Of RDOFolder))
        MyBase.New(oList)
    End Sub
End Class

Public Class RDOFolder

    Public Property Name As String
    Public Property DefaultMessageClass As String = "IPM.Note"
    Public Property Parent As RDOFolder
    Public Property Store As RDOStore
    Public Property FolderKind As rdoFolderKind = rdoFolderKind.fkGeneric
    Friend IsDefault As Boolean
    Friend ReadOnly FolderList As New List(Of RDOFolder)
    Friend ReadOnly ItemList As New List(Of RDOMailClass)

    Public ReadOnly Property Folders As RDOFolders
        Get
            Return New RDOFolders(FolderList)
        End Get
    End Property

    Public ReadOnly Property Items As RDOItems
        Get
            Return New RDOItems(Me, ItemList)
        End Get
    End Property

    ''' <summary>
    ''' The kind of default folder that a folder of this class would be.
    ''' </summary>
    Friend ReadOnly Property DefaultKind As rdoDefaultFolders
        Get
            Select Case UCase(DefaultMessageClass)
                Case "IPM.APPOINTMENT" : Return rdoDefaultFolders.olFolderCalendar
                Case "IPM.CONTACT" : Return rdoDefaultFolders.olFolderContacts
                Case "IPM.TASK" : Return rdoDefaultFolders.olFolderTasks
                Case Else : Return rdoDefaultFolders.olFolderInbox
            End Select
        End Get
    End Property

    ''' <summary>
    ''' The appointments whose time overlaps the range, sorted by start when SortAscending.
    ''' </summary>
    Public Function GetActivitiesForTimeRange(ByVal StartTime As Date, ByVal EndTime As Date, ByVal SortAscending As Boolean) As RDOItems
        Dim oList As List(Of RDOMailClass) = ItemList.FindAll(
            Function(o) TypeOf o Is RDOAppointmentItem AndAlso
                CType(o, RDOAppointmentItem).Start <= EndTime AndAlso CType(o, RDOAppointmentItem).End >= StartTime)
        If SortAscending Then oList.Sort(Function(a, b) Date.Compare(CType(a, RDOAppointmentItem).Start, CType(b, RDOAppointmentItem).Start))
        Return New RDOItems(Nothing, oList)
    End Function

    ''' <summary>
    ''' This folder or the first folder below it that fits.
    ''' </summary>
    Friend Function FindFolder(ByVal oTest As Predicate(Of RDOFolder)) As RDOFolder
        If oTest(Me) Then Return Me
        For Each oFolder As RDOFolder In FolderList
            Dim oFound As RDOFolder = oFolder.FindFolder(oTest)
            If oFound IsNot Nothing Then Return oFound
        Next
        Return Nothing
    End Function

    Friend Function FindItem(ByVal EntryID As String) As RDOMailClass
        Dim oItem As RDOMailClass = Nothing
        FindFolder(Function(o)
                       oItem = o.ItemList.Find(Function(i) i.EntryID = EntryID)
                       Return oItem IsNot Nothing
                   End Function)
        Return oItem
    End Function

End Class

Public Class RDOItems : Inherits RDOCollection(Of RDOMailClass)

    Private Shared ReadOnly PropTags As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"3A08", "BusinessTelephoneNumber"}, {"3A09", "HomeTelephoneNumber"}, {"3A1A", "PrimaryTelephoneNumber"},
        {"3A1B", "Business2TelephoneNumber"}, {"3A1C", "MobileTelephoneNumber"}, {"3A1F", "OtherTelephoneNumber"},
        {"3A2F", "Home2TelephoneNumber"}, {"5D02", "SenderEmailAddress"}}

    Private ReadOnly m_Folder As RDOFolder

    Friend Sub New(ByVal oFolder As RDOFolder, ByVal oList As List(Of RDOMailClass))
        MyBase.New(oList)
        m_Folder = oFolder
    End Sub

    ''' <summary>
    ''' A new item in the folder, of the type that its message class (by default the folder's)
    ''' names.
    ''' </summary>
    Public Function Add(Optional ByVal MessageClass As String = "") As RDOMailClass
        If Len(MessageClass) = 0 Then MessageClass = m_Folder.DefaultMessageClass
        Dim oItem As RDOMailClass = RDOMailClass.Create(MessageClass)
        List.Add(oItem)
        Return oItem
    End Function

    ''' <summary>
    ''' The items that fit any of the filter's conditions, "property" LIKE 'text' or
    ''' "property" = 'text', compared without regard to case ('' stands for a quote and % for any
    ''' run of characters), ordered by "order by property asc|desc" when the filter has it.
    ''' </summary>
    Public Function Restrict(ByVal Filter As String) As RDOItems
        Dim oConditions As New List(Of KeyValuePair(Of String, Regex))
        For Each oMatch As Match In Regex.Matches(Filter, """([^""]+)""\s*(LIKE|=)\s*'((?:[^']|'')*)'", RegexOptions.IgnoreCase)
            Dim sText As String = Regex.Escape(Replace(oMatch.Groups(3).Value, "''", "'"))
            If UCase(oMatch.Groups(2).Value) = "LIKE" Then sText = Replace(sText, "%", ".*")
            oConditions.Add(New KeyValuePair(Of String, Regex)(oMatch.Groups(1).Value, New Regex("^" & sText & "$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)))
        Next
        Dim oList As List(Of RDOMailClass) = List.FindAll(
            Function(oItem) oConditions.Exists(
                Function(oCondition)
                    Dim sValue As String = ReadProperty(oItem, oCondition.Key)
                    Return sValue IsNot Nothing AndAlso oCondition.Value.IsMatch(sValue)
                End Function))

        Dim oOrder As Match = Regex.Match(Filter, "order\s+by\s+""?(\w+)""?\s*(asc|desc)?", RegexOptions.IgnoreCase)
        If oOrder.Success Then
            Dim iSign As Integer = If(UCase(oOrder.Groups(2).Value) = "DESC", -1, 1)
            Dim sProperty As String = oOrder.Groups(1).Value
            oList.Sort(Function(a, b) iSign * Comparer.Default.Compare(ReadValue(a, sProperty), ReadValue(b, sProperty)))
        End If
        Return New RDOItems(m_Folder, oList)
    End Function

    ''' <summary>
    ''' The text of a property named or given as a MAPI proptag URL; Nothing when the item does
    ''' not hold it.
    ''' </summary>
    Private Shared Function ReadProperty(ByVal oItem As RDOMailClass, ByVal sName As String) As String
        Dim oTag As Match = Regex.Match(sName, "/proptag/0x([0-9a-f]{4})", RegexOptions.IgnoreCase)
        If oTag.Success AndAlso Not PropTags.TryGetValue(oTag.Groups(1).Value, sName) Then Return Nothing
        Dim oValue As Object = ReadValue(oItem, sName)
        If oValue Is Nothing Then Return Nothing
        Return CStr(oValue)
    End Function

    Private Shared Function ReadValue(ByVal oItem As RDOMailClass, ByVal sName As String) As Object
        Dim oProperty As PropertyInfo = oItem.GetType.GetProperty(sName, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
        If oProperty Is Nothing Then Return Nothing
        Return oProperty.GetValue(oItem, Nothing)
    End Function

End Class
