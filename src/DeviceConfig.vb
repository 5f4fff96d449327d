' Lists mail profiles, the stores of one profile and the contact folders of one store, and returns
' each list as the OuterXml of a dbPacket tree. Instances live in the server process and are
' called over remoting. All three queries share the session in m_Session, so they must run in
' order: GetProfiles makes a fresh session, GetStores swaps it for one logged on to a profile, and
' GetFolders reads stores from that session. Errors go to DealError, and execution resumes at the
' next statement.
Imports System
Imports devCommon
Imports System.Runtime.InteropServices
Imports interop.outlookmodel

Public Class DeviceConfig : Inherits MarshalByRefObject
    Implements IDisposable

    ''' <summary>
    ''' GetProfiles and GetStores each replace this session, logging off and releasing the previous
    ''' COM object first.
    ''' </summary>
    Private m_Session As RDOSession
    ''' <summary>
    ''' Counts live instances across all threads. New raises it and Dispose(True) lowers it, and
    ''' Interlocked keeps the count right when remoting calls arrive on different threads.
    ''' </summary>
    Private Shared gCount As Integer = 0
    Sub New()

        On Error GoTo EH

        Threading.Interlocked.Increment(gCount)

        If Not (gfrmMain Is Nothing) Then
            gfrmMain.LogAdd("Config+: " & gCount)
        End If

        Exit Sub
EH:
        DealError(Err.Description & " @ devOutlook.New")
        Resume Next
    End Sub
    Public Function GetProfiles() As String


        On Error GoTo EH

        Dim Nodes As dbPacket
        Dim item As dbPacket
        Dim sText As String
        Dim oProfiles As RDOProfiles

        Nodes = New dbPacket("Profiles")

        If Not (gfrmMain Is Nothing) Then
            gfrmMain.LogAdd("GetProfiles")
        End If

        ' Each call logs off and releases m_Session and replaces it with a new session that is not
        ' logged on yet. GetStores and GetFolders work on m_Session.
        If Not m_Session Is Nothing Then
            If m_Session.LoggedOn Then m_Session.Logoff()
            Marshal.ReleaseComObject(m_Session)
        End If
        m_Session = CreateObject("OutlookModel.rdoSession")
        If Not (m_Session Is Nothing) Then

            oProfiles = m_Session.Profiles
            For Each sText In oProfiles
                item = New dbPacket("Profile")
                item.Value("Name") = sText
                Nodes.Append(item)

                If Not (gfrmMain Is Nothing) Then
                    gfrmMain.LogAdd("  " & sText)
                End If
            Next
        Else

            ' Reached when the session object could not be created. The caller still gets a
            ' Profiles list, holding one entry whose Name reads "Could not connect to Outlook"
            ' after QT fills in <1>.
            item = New dbPacket("Profile")
            item.Value("Name") = QT("Could not connect to <1>", , "Outlook")
            Nodes.Append(item)

        End If

        Return Nodes.OuterXml

        Exit Function
EH:
        DealError(Err.Description & "  @  Device.GetProfiles")
        Resume Next

    End Function
    Public Function GetStores(ByVal sProfile As String) As String

        On Error GoTo EH

        Dim Nodes As dbPacket
        Dim item As dbPacket
        Dim h As Integer
        Dim oStores As RDOStores

        Nodes = New dbPacket("Stores")

        If Not (gfrmMain Is Nothing) Then
            gfrmMain.LogAdd("GetStores: " & sProfile)
        End If

        If m_Session.LoggedOn Then
            m_Session.Logoff()
        End If
        Marshal.ReleaseComObject(m_Session)

        m_Session = CreateObject("OutlookModel.rdoSession")
        ' Logs on to the named profile with no password given, so the stores listed next, and in
        ' GetFolders, come from this profile.
        m_Session.Logon(sProfile, , False, True)

        oStores = m_Session.Stores
        For h = 1 To oStores.Count
            item = New dbPacket("Store")
            item.Value("Name") = oStores.Item(h).Name
            Nodes.Append(item)
        Next

        Return Nodes.OuterXml


        Exit Function
EH:
        DealError(Err.Description & "  @  Device.GetStores")
        Resume Next

    End Function
    Public Function GetFolders(ByVal sProfile As String, ByVal sStore As String) As String

        On Error GoTo EH

        Dim oStore As RDOStore
        Dim Nodes As dbPacket

        Nodes = New dbPacket("Folders")
        If Not (gfrmMain Is Nothing) Then
            gfrmMain.LogAdd("GetFolders: " & sProfile & "," & sStore)
        End If

        ' Looks the store up by name in the session that GetStores logged on; sProfile goes only
        ' to the log.
        oStore = m_Session.Stores.Item(sStore)
        AddFolders(Nodes, oStore.RootFolder, 0)

        Return Nodes.OuterXml
        Exit Function
EH:
        DealError(Err.Description & "  @  Device.GetFolders")
        Resume Next
    End Function
    ''' <summary>
    ''' Walks the folder tree depth first and appends a Folder node for each child whose default
    ''' message class, in upper case, is IPM.CONTACT or IPM.CONTACT.GALCONTACTS. It recurses through
    ''' folders of every class, so contact folders nested under other folders are found too.
    ''' </summary>
    Private Sub AddFolders(ByVal xItems As dbPacket, ByVal fld As RDOFolder, ByVal iDepth As Integer)

        ' A failing folder property skips only that statement, so one bad folder does not end the
        ' walk.
        On Error Resume Next

        Dim item As dbPacket

        Dim folders As RDOFolders
        Dim h As Integer
        Dim sPath As String
        Dim sClass As String

        folders = fld.Folders
        If folders Is Nothing Then Return

        For h = 1 To folders.Count

            sPath = ""
            sPath = folders.Item(h).Name

            ' Names carry one parent level unless the parent is IPM_SUBTREE: a folder Work under
            ' Contacts becomes Contacts\Work.
            If folders.Item(h).Parent.Name <> "IPM_SUBTREE" Then sPath = folders.Item(h).Parent.Name & "\" & sPath

            If Len(sPath) = 0 Then Continue For

            sClass = UCase(folders.Item(h).DefaultMessageClass)

            If sClass = "IPM.CONTACT" Or sClass = "IPM.CONTACT.GALCONTACTS" Then

                item = New dbPacket("Folder")
                item.Value("Name") = sPath
                item.Value("Count") = folders.Item(h).Items.Count

                If InStr(folders.Item(h).DefaultMessageClass, ".Contact", CompareMethod.Text) > 0 Then
                    item.Value("Contact") = "1"
                ElseIf InStr(folders.Item(h).DefaultMessageClass, ".Appointment", CompareMethod.Text) > 0 Then
                    item.Value("Appointment") = "1"
                End If

                xItems.Append(item)

            End If

            ' The first call passes depth 0 for the root, and recursion continues while iDepth is
            ' 3 or less. The depth-4 call still lists its children but goes no deeper, so folders
            ' up to five levels below the root are examined.
            If iDepth <= 3 Then AddFolders(xItems, folders(h), iDepth + 1)

        Next
    End Sub
    Public Function IsReady() As Boolean

        Return True

    End Function
#Region "Dispose Support"

    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        On Error GoTo EH
        ' A second call does nothing. The count is lowered and the session released only on a call
        ' through the public Dispose.
        If Not Me.disposedValue Then

            If disposing Then

                Threading.Interlocked.Decrement(gCount)

                If Not m_Session Is Nothing Then
                    If m_Session.LoggedOn Then m_Session.Logoff()
                    Marshal.ReleaseComObject(m_Session)
                End If

                If Not (gfrmMain Is Nothing) Then
                    gfrmMain.LogAdd("Config-: " & gCount)
                End If

            End If

        End If
        Me.disposedValue = True
        Exit Sub

EH:
        DealError(Err.Description & "  @  Device.Dispose")
        Resume Next

    End Sub
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
