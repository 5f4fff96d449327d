' Wraps a MAPI session, reached through the RDO objects of interop.outlookmodel, as a remotable
' device that a host drives through public methods and that answers in dbPacket and dbResult XML.
' Initialize parses the configuration and resolves the profile and store. Load then runs
' Load_Async inline or on the thread pool to log on and bind the contacts, calendar, tasks and
' inbox folders. The query, cache, search and send methods call TestSession first, and TestSession
' reloads a dropped session. Fetched COM objects are passed to ReleaseObject, and a shared counter
' moved by New and Unload tells the host to quit once no instance is left.
Imports System.Text
Imports System.Threading
Imports Microsoft.Win32
Imports interop.outlookmodel

''' <summary>
''' Derives from MarshalByRefObject, so callers in another application domain or process work on
''' this one instance through a proxy rather than on a copy. All the fields below are therefore
''' shared by every caller of that proxy.
''' </summary>
Public Class DeviceSrv
    Inherits MarshalByRefObject

    '-> CID Processing
    Private Index As Integer
    ''' <summary>
    ''' Drives the CacheRecord protocol. CacheStart sets "START", the priming call of CacheRecord
    ''' moves it to "RUN", CacheStop sets "TERMINATE", and the call that reports end of data sets
    ''' "END".
    ''' </summary>
    Private CacheState As String
    Private objCache As RDOItems
    '-> CID Processing

    Protected m_Id As String = ""
    ''' <summary>
    ''' Load sets this to "MISSING" before it queues a background load, and Load_Async sets it to
    ''' "LOADED" or "ERROR". GetProperty("STATE") returns it, so a caller can poll after a PENDING
    ''' result.
    ''' </summary>
    Protected m_State As String = "MISSING"
    Protected m_UserState As String = "UNKNOWN"

    ''' <summary>
    ''' Holds the parsed configuration from Initialize. Load_Async, Load, ValidateDestination and
    ''' the profile and store resolution all read settings from it.
    ''' </summary>
    Protected m_Config As dbPacket = New dbPacket("Configuration")
    ''' <summary>
    ''' Set True only at the very end of a successful Load_Async and cleared by UnloadObjects.
    ''' TestSession refuses every query while it is False.
    ''' </summary>
    Protected m_Ready As Boolean = False
    ''' <summary>
    ''' Set by Initialize whenever a new configuration string is parsed and cleared by Load. It
    ''' makes Load rebuild the session even when the device is already ready.
    ''' </summary>
    Protected m_ConfigChanged As Boolean = False
    ''' <summary>
    ''' Collects one "Row" packet per AppendLog call. GetProperty("LOG") returns it as XML.
    ''' </summary>
    Protected m_Log As dbPacket = New dbPacket("Log")

    Protected m_Capabilities As dbPacket = New dbPacket("Capabilities")
    Protected m_Location As dbPacket = New dbPacket("Location")
    ''' <summary>
    ''' Taken from the UseFilter setting, which defaults to on. When it is off, Search skips every
    ''' Restrict query and tests each item of the contacts folder itself.
    ''' </summary>
    Protected m_UseFilter As Boolean = True

    Private EventNo As Integer = 0

    ''' <summary>
    ''' Error text written by the handlers of Load_Async and SendMessage, which record it here
    ''' instead of calling DealError. Those two methods clear it at their start and read it
    ''' afterwards to decide between failure and success.
    ''' </summary>
    Private m_Error As String
    Private m_Disabled As Boolean = False
    Private m_LastMeetingId As String = ""
    Private m_Meeting As dbPacket = New dbPacket

    ''' <summary>
    ''' Assigned only inside CheckRunning and released in UnloadObjects.
    ''' </summary>
    Private oOutlook As Object
    ''' <summary>
    ''' The MAPI session. Load_Async creates it and logs it on, and UnloadObjects logs it off and
    ''' releases it. Every folder below comes from it.
    ''' </summary>
    Private oMapiSess As RDOSession
    Private oFoldContacts As RDOFolder
    Private oFoldAppointments As RDOFolder
    Private oFoldTasks As RDOFolder
    Private oFoldMessages As RDOFolder

    ''' <summary>
    ''' Folder names from the configuration, upper-cased. After Load_Async normalises them, an empty
    ''' name means the store's default folder, and a name of "NONE" or one starting with "(" leaves
    ''' the folder unset.
    ''' </summary>
    Private namContacts As String
    Private namAppointments As String
    Private namTasks As String
    Private namMessages As String
    ''' <summary>
    ''' The collection that CacheRecord enumerates. It holds either the global address list entries
    ''' or the contacts folder items, depending on the folder's default message class.
    ''' </summary>
    Private oCacheContacts As Object
    ''' <summary>
    ''' A one-item cache used by GetName and GetPicture. When a lookup asks for the same entry ID as
    ''' the item held here, the held item is reused and no new fetch is made.
    ''' </summary>
    Private objLastContact As RDOContactItem
    Private Profile As String
    ''' <summary>
    ''' Upper-cased store name. When it is empty, RecursiveFind searches every store of the session
    ''' in order.
    ''' </summary>
    Private Store As String
    Public UniqueId As String = GetGuid(False)
    ''' <summary>
    ''' When True, DoAction shows a contact on its own STA thread instead of on the host form's UI
    ''' thread.
    ''' </summary>
    Private bAsynchPop As Boolean

    ''' <summary>
    ''' Counts live instances in the application domain. New increments it, Unload decrements it,
    ''' and a count of zero or less makes Unload ask the host to quit.
    ''' </summary>
    Private Shared gCount As Integer = 0

    Public Sub New()
        ' Each method sends runtime errors to EH, which reports them and resumes at the statement
        ' after the failing one. The normal body begins at Start.
        On Error GoTo EH
        GoTo Start
EH:
        DealError(Err.Description & " @ devOutlook.New")
        Resume Next
Start:
        m_Log = New dbPacket("Log")

        ' The increment is interlocked because instances can be created from different remoting
        ' threads. Unload holds the matching decrement.
        Interlocked.Increment(gCount)


        Me.AppendLog(Process.GetCurrentProcess.ProcessName)
        Me.AppendLog("Count+: " & gCount)
    End Sub

    ''' <summary>
    ''' Returning Nothing gives the remoted object an infinite lease, so an idle proxy is never
    ''' disconnected by lease expiry.
    ''' </summary>
    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    ''' <summary>
    ''' Parses the configuration packet string and fills the settings that Load_Async later uses:
    ''' Id, AsynchPop, UseFilter, Profile and Store. It does not touch the session. A new
    ''' configuration only takes effect on the next Load, because that call sees m_ConfigChanged
    ''' set.
    ''' </summary>
    Public Function Initialize(Config As String) As dbResult
        On Error GoTo EH
        GoTo Start
EH:
        DealError(Err.Description & " @ devOutlook.Initialize")
        Resume Next
Start:
        ' Opens the current user's MAPI profile list read-only. The key is Nothing when no profile
        ' exists, and it is needed only when the default profile has to be looked up.
        Dim oProfiles As RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows NT\CurrentVersion\Windows Messaging Subsystem\Profiles", False)


        If Not m_Config Is Nothing Then

            ' When the current packet reports itself equal to the incoming string, the settings
            ' are left alone and m_ConfigChanged stays as it was. A later Load on a ready device
            ' then returns at once.
            If m_Config.Equals(Config) Then
                If Not oProfiles Is Nothing Then oProfiles.Close()
                Return New dbResult("SUCCESS")
            End If
        End If


        ' Any configuration that differs is reparsed and flagged, so the next Load unloads the
        ' objects and logs on again.
        m_Config = UCDatabase.StringToPacket(Config)
        m_ConfigChanged = True

        ' An unparsable or invalid string falls back to an empty "Configuration" packet, so every
        ' Value call below reads its default instead of failing.
        If m_Config Is Nothing Then m_Config = New dbPacket("Configuration")

        If m_Config.Valid = False Then m_Config = New dbPacket("Configuration")

        ' An Id setting that is missing gets a fresh GUID from GetGuid.
        m_Id = m_Config.Value("Id", GetGuid(False))

        ' AsynchPop has no default passed, so it is on only when set. UseFilter defaults to "1",
        ' so it is on unless turned off.
        bAsynchPop = IsTrue(m_Config.Value("AsynchPop"))
        m_UseFilter = IsTrue(m_Config.Value("UseFilter", "1"))

        Me.AppendLog("Initializing")
        Me.AppendLog("Asynch pop: " & bAsynchPop)

        Profile = m_Config.Value("Profile")
        ' An empty Profile, "(DEFAULT)" in any case, or the translated "(Default)" from
        ' OutlookSrv.QT all select the profile named under DefaultProfile in the registry. For
        ' example, Profile "(default)" upper-cases to "(DEFAULT)" and becomes that registry value.
        If Len(Profile) = 0 OrElse UCase(Profile) = "(DEFAULT)" Or UCase(Profile) = UCase(OutlookSrv.QT("(Default)")) Then

            ' Without the registry key there is no way to find a default profile, so the call
            ' reports NOTAVAILABLE and no settings beyond this point are filled.
            If oProfiles Is Nothing Then
                Return New dbResult("FAILURE", "NOTAVAILABLE")
            End If

            Profile = oProfiles.GetValue("DefaultProfile")
        End If

        ' Store is compared in upper case later. "(DEFAULT)" is turned into empty, which
        ' RecursiveFind treats as searching all stores.
        Store = UCase(m_Config.Value("Store"))
        If Store = "(DEFAULT)" Then Store = ""

        oProfiles.Close()


        Return New dbResult("SUCCESS")
    End Function

    ''' <summary>
    ''' Brings the device to the loaded state. It returns SUCCESS at once when the device is ready
    ''' and the configuration is unchanged. Otherwise it tears down the old session and runs
    ''' Load_Async either inline or on the thread pool, as the Blocking setting chooses.
    ''' </summary>
    Public Function Load() As dbResult

        On Error GoTo EH
        GoTo Start
EH:
        DealError(Err.Description & " @ devOutlook.Load")
        Resume Next
Start:
        If m_ConfigChanged = False And m_Ready = True Then

            Return New dbResult("SUCCESS")
        End If

        ' A ready device is unloaded before reloading, so the old session is logged off and its
        ' folders are released before new ones are bound.
        If m_Ready = True Then UnloadObjects()

        m_ConfigChanged = False

        ' Blocking defaults to "1". In that mode the load finishes before the return, and the
        ' result depends only on whether the contacts folder was bound, the one folder Load_Async
        ' requires.
        If IsTrue(m_Config.Value("Blocking", "1")) Then
            Load_Async(Nothing)
            If Not oFoldContacts Is Nothing Then
                Return New dbResult("SUCCESS")
            Else
                Return New dbResult("FAILURE", "NOTAVAILABLE", "Could not load contacts folder")
            End If

        Else
            ' The state is reset before queueing, so a caller polling GetProperty("STATE") never
            ' sees the LOADED or ERROR of a previous run.
            m_State = "MISSING"
            ThreadPool.QueueUserWorkItem(AddressOf Load_Async)

            ' The PENDING result carries PendingId=LoadOutlook. The outcome is later seen through
            ' m_State changing to LOADED or ERROR.
            Return New dbResult("PENDING", New dbPacket("Packet", "PendingId=LoadOutlook"))
        End If

    End Function


    ''' <summary>
    ''' Takes an Object parameter so that it can serve as a thread-pool WaitCallback. The argument
    ''' is not read. Its handler stores each error in m_Error and resumes, and the m_Error checks at
    ''' Cleanup and at the end then turn any failure into m_State "ERROR".
    ''' </summary>
    Public Sub Load_Async(ByVal state As Object)
        On Error GoTo EH
        GoTo Start
EH:
        m_Error = Err.Description
        Me.AppendLog("Error: " & m_Error)
        Resume Next
Start:
        ' Cleared so that only errors raised during this run can fail it.
        m_Error = ""

        ' Example of the normalisation that follows. AppointmentsFolder "(None)" becomes "(NONE)"
        ' and then "NONE", which RecursiveFind rejects, so no calendar is bound. "(Default)"
        ' becomes "(DEFAULT)", starts with "(", and is emptied, so the default calendar is used.
        namContacts = UCase(m_Config.Value("ContactsFolder", ""))
        namAppointments = UCase(m_Config.Value("AppointmentsFolder", ""))
        namMessages = UCase(m_Config.Value("MessagesFolder", ""))
        namTasks = UCase(m_Config.Value("TasksFolder", ""))

        ' For contacts, messages and tasks only "(DEFAULT)" is emptied. Any other bracketed name,
        ' such as "(OTHER)", stays and makes RecursiveFind return Nothing for that folder.
        If namContacts = "(DEFAULT)" Then namContacts = ""
        If UCase(namAppointments) = "(NONE)" Then namAppointments = "NONE"
        If Left(namAppointments, 1) = "(" Then namAppointments = ""
        If namMessages = "(DEFAULT)" Then namMessages = ""
        If namTasks = "(DEFAULT)" Then namTasks = ""

        Me.AppendLog("Creating Mapi Session")

        ' If CreateObject fails, the handler resumes with the session still Nothing. That case is
        ' caught just below.
        If oMapiSess Is Nothing Then
            Me.AppendLog("Creating object")
            oMapiSess = CreateObject("OutlookModel.rdoSession")
        End If
        If oMapiSess Is Nothing Then
            Me.AppendLog("Registering dll")
            ' Registers OutlookModel.dll silently with regsvr32 in a hidden window, then tries to
            ' create the session once more.
            Shell("regsvr32 OutlookModel.dll /s", AppWinStyle.Hide)
            oMapiSess = CreateObject("OutlookModel.rdoSession")
            If oMapiSess Is Nothing Then
                ' m_Error already holds the text from the failed CreateObject, captured by the
                ' handler, and it is appended to this message.
                m_Error = "Could not create MAPI session: " & m_Error
                GoTo Cleanup
            End If
        End If

        Me.AppendLog("Logon: " & Profile)
        ' Logs on with the profile name resolved in Initialize and no password. A logon error is
        ' stored in m_Error by the handler and stops the load at Cleanup.
        oMapiSess.Logon(Profile, , False, True)


' Reached both by falling through after logon and by the jump from a failed session creation.
' Either way an error recorded so far ends the load with state ERROR.
Cleanup:
        If Len(m_Error) Then
            Me.AppendLog("Error: " & m_Error)
            m_State = "ERROR"
            Return
        End If
        'Contacts
        If OutlookSrv.bDebug Then
            Me.AppendLog("Thread: " & Thread.CurrentThread.ManagedThreadId)
        End If

        ' An empty name binds the session's default folder of that kind. Only folders still unset
        ' after this step are searched for by name below.
        If Len(namContacts) = 0 Then
            oFoldContacts = oMapiSess.GetDefaultFolder(rdoDefaultFolders.olFolderContacts)
        End If

        If Len(namAppointments) = 0 Then
            oFoldAppointments = oMapiSess.GetDefaultFolder(rdoDefaultFolders.olFolderCalendar)
        End If

        If Len(namTasks) = 0 Then
            oFoldTasks = oMapiSess.GetDefaultFolder(rdoDefaultFolders.olFolderTasks)
        End If

        If Len(namMessages) = 0 Then
            oFoldMessages = oMapiSess.GetDefaultFolder(rdoDefaultFolders.olFolderInbox)
        End If

        ' Any folder still unset is searched by its configured name across the stores. A name of
        ' "NONE", or one starting with "(", yields Nothing and leaves the folder unset.
        If oFoldContacts Is Nothing Then
            Me.AppendLog("Store: " & IIf(Len(Store) = 0, "(Default)", Store))
            oFoldContacts = CType(RecursiveFind(Nothing, "", namContacts), RDOFolder)
        End If
        If oFoldAppointments Is Nothing Then
            Me.AppendLog("Store: " & IIf(Len(Store) = 0, "(Default)", Store))
            oFoldAppointments = CType(RecursiveFind(Nothing, "", namAppointments), RDOFolder)
        End If
        If oFoldTasks Is Nothing Then
            Me.AppendLog("Store: " & IIf(Len(Store) = 0, "(Default)", Store))
            oFoldTasks = CType(RecursiveFind(Nothing, "", namTasks), RDOFolder)
        End If
        If oFoldMessages Is Nothing Then
            Me.AppendLog("Store: " & IIf(Len(Store) = 0, "(Default)", Store))
            oFoldMessages = CType(RecursiveFind(Nothing, "", namMessages), RDOFolder)
        End If


        Me.AppendLog("Contacts: " & namContacts & " " & IIf(Not oFoldContacts Is Nothing, "Active", "Inactive"))
        Me.AppendLog("Appointments: " & namAppointments & " " & IIf(Not oFoldAppointments Is Nothing, "Active", "Inactive"))
        Me.AppendLog("Tasks: " & namTasks & " " & IIf(Not oFoldTasks Is Nothing, "Active", "Inactive"))
        Me.AppendLog("Messages: " & namMessages & " " & IIf(Not oFoldMessages Is Nothing, "Active", "Inactive"))

        ' Errors raised while the folders were bound also end the load, even when the folders
        ' themselves came back.
        If Len(m_Error) Then
            Me.AppendLog("Error: " & m_Error)
            m_State = "ERROR"
            Return
        End If

        ' Contacts is the only folder the load requires. A missing calendar, tasks or messages
        ' folder still leaves the device LOADED, and the methods that need those folders fail on
        ' their own checks.
        If oFoldContacts Is Nothing Then
            m_State = "ERROR"
            Return
        End If
        Me.AppendLog("Ready")

        ' m_Ready is set before m_State, so a caller that sees LOADED also gets past the m_Ready
        ' check in TestSession.
        m_Ready = True
        m_State = "LOADED"
    End Sub


    ''' <summary>
    ''' Releases everything this instance holds and removes it from the shared count. When the count
    ''' drops to zero or below, OutlookSrv.Quit is called, so unloading the last instance shuts the
    ''' host down. Each call decrements the count once.
    ''' </summary>
    Public Function Unload() As dbResult
        On Error GoTo EH
        GoTo Start
EH:
        DealError(Err.Description & " @ devOutlook.Unload")
        Resume Next
Start:
        Me.UnloadObjects()

        Interlocked.Decrement(gCount)


        Me.AppendLog("Count--: " & gCount)

        If gCount <= 0 Then OutlookSrv.Quit()

        Return New dbResult("SUCCESS")
    End Function

    ''' <summary>
    ''' Releases the cached contact, the four folders, the cache enumeration, the session and
    ''' oOutlook. ReleaseObject takes its argument ByRef, so each field is Nothing afterwards and a
    ''' later Load starts from scratch. The session is logged off before it is released.
    ''' </summary>
    Public Sub UnloadObjects()
        On Error GoTo EH
        GoTo Start
EH:
        DealError(Err.Description & " @ devOutlook.UnloadObjects")
        Resume Next
Start:
        Me.ReleaseObject(objLastContact)
        Me.ReleaseObject(oFoldAppointments)
        Me.ReleaseObject(oFoldContacts)
        Me.ReleaseObject(oFoldMessages)
        Me.ReleaseObject(oFoldTasks)
        Me.ReleaseObject(oCacheContacts)
        If Not oMapiSess Is Nothing Then oMapiSess.Logoff()
        Me.ReleaseObject(oMapiSess)

        Me.ReleaseObject(oOutlook)
        ' Clearing m_Ready makes TestSession fail until Load_Async completes again.
        m_Ready = False
    End Sub

    ''' <summary>
    ''' Answers only "LOG", the log rows as XML, and "STATE", the load state, in any letter case.
    ''' Any other name falls out of the Select and returns Nothing.
    ''' </summary>
    Public Function GetProperty(sProperty As String) As Object

        On Error GoTo EH
        GoTo Start
EH:
        DealError(Err.Description & " @ devOutlook.GetProperty: " & sProperty)
        Resume Next
Start:
        Select Case UCase(sProperty)
            Case "LOG"
                Return m_Log.OuterXml
            Case "STATE"
                Return m_State
        End Select
    End Function
    ''' <summary>
    ''' Starts a contact cache pass. sType is not read. With no session, the call returns Load's
    ''' result, CacheState stays "START", and the first CacheRecord call then primes the
    ''' enumeration. With a live session, CacheRecord is called here at once and primes it.
    ''' </summary>
    Public Function CacheStart(sType As String) As dbResult

        On Error GoTo EH
        GoTo Start
EH:
        DealError(Err.Description & " @ devOutlook.CacheStart")
        Resume Next
Start:
        'Initialize cache index
        CacheState = "START"
        If oMapiSess Is Nothing Then Return Me.Load()

        If Me.TestSession = False Then Return New dbResult("FAILURE", "NOTREADY")

        Return Me.CacheRecord()
    End Function

    ''' <summary>
    ''' Drops the enumeration and sets "TERMINATE", then calls CacheRecord. That call sees the
    ''' state, returns the Eof=1 packet and sets the state to "END".
    ''' </summary>
    Public Function CacheStop() As dbResult
        On Error GoTo EH
        GoTo Start
EH:
        DealError(Err.Description & " @ devOutlook.CacheStop")
        Resume Next
Start:
        Me.ReleaseObject(oCacheContacts)
        CacheState = "TERMINATE"

        Return Me.CacheRecord
    End Function

    ''' <summary>
    ''' Returns the calendar entries that overlap [dFrom, dTo], up to iMaxRows of them and sorted by
    ''' start. The root packet also carries the current presence, which starts as "Available" and is
    ''' replaced by any entry in progress now whose BusyState is Busy or Away. When several such
    ''' entries exist, the last one enumerated wins.
    ''' </summary>
    Public Function GetAppointments(dFrom As Date, dTo As Date, iMaxRows As Integer) As dbResult
        On Error GoTo EH
        GoTo Start
EH:
        DealError(Err.Description & " @ devOutlook.GetAppointments")
        Resume Next
Start:
        Dim rdAppt As dbPacket = New dbPacket
        Dim rdList As dbPacket = rdAppt("Entities", True)
        Dim dStartTime As Date
        Dim dEndTime As Date

        Dim i As Integer


        Dim oFolder As Object
        Dim oItems As RDOItems

        Dim oItem As RDOAppointmentItem
        Dim rd As dbPacket
        Dim bAdd As Boolean
        Dim sBusyState As String = "General"

        If OutlookSrv.bDebug Then Me.AppendLog("GetAppointments: " & dFrom.ToShortDateString & "-" & dTo.ToShortDateString)

        If Me.TestSession = False Then Return New dbResult("FAILURE", "NOTREADY")

        If oFoldAppointments Is Nothing Then Return New dbResult("FAILURE", "NOTAVAILABLE")

        oFolder = oFoldAppointments

        ' Asks the calendar folder for its activities in the range. Each one is still tested below
        ' against the window with its own start and end times.
        oItems = oFolder.GetActivitiesForTimeRange(dFrom, dTo, True)
        If oItems Is Nothing Then
            Return New dbResult("FAILURE", "NOENTITY")
        End If

        rdAppt.Value("Profile") = "Available"


        For i = 1 To oItems.Count
            ' Errors are suppressed only while an item is fetched. An item that cannot be read, or
            ' is not an appointment, leaves oItem Nothing and is skipped.
            On Error Resume Next
            oItem = Nothing
            oItem = TryCast(oItems.Item(i), RDOAppointmentItem)
            On Error GoTo EH

            If Not oItem Is Nothing Then
                ' The dates are reset so that a failed property read under the resuming handler
                ' cannot reuse the times of the previous item.
                dStartTime = Nothing
                dEndTime = dStartTime

                dStartTime = oItem.Start
                ' Moving the end back one minute keeps entries that end exactly at the window
                ' start, or exactly now, from counting as overlapping. For example, with dFrom at
                ' 10:00 an entry from 9:00 to 10:00 gets an end of 9:59 and is excluded.
                dEndTime = DateAdd(DateInterval.Minute, -1, oItem.End)


                If dStartTime <= dTo And dEndTime >= dFrom Then
                    rd = UCDatabase.StringToPacket(GetAppointment(oItem))

                    ' Rows past iMaxRows are dropped from the list but still take part in the
                    ' presence check below. An iMaxRows of zero gives an empty list with presence
                    ' still set.
                    If rdList.Count < iMaxRows Then rdList.Append(rd)
                    ReleaseObject(oItem)

                    'Add only busy appointments into the main folder definition
                    If dStartTime <= Now And dEndTime >= Now Then

                        bAdd = False

                        Select Case UCase(rd.Value("BusyState"))
                            ' sBusyState is fixed at "General" in this method, so both Busy and
                            ' Away entries qualify for presence.
                            Case "BUSY" : If sBusyState = "General" Then bAdd = True
                            Case "AWAY" : bAdd = True
                        End Select

                        If bAdd Then
                            Dim sLoc As String = rd.Value("Location")

                            rdAppt.Value("Profile") = Proper(rd.Value("BusyState"))
                            rdAppt.Value("Until") = rd.Value("DateEnd")
                            rdAppt.Value("AppointmentId") = rd.Id
                            ' Example: Subject "Review" and Location "Room 2" give "Review - Room
                            ' 2". A private entry gets the Subject "Appointment" from
                            ' GetAppointment and no location, so its text is just "Appointment".
                            rdAppt.Value("AbsenceText") = rd.Value("Subject", "Meeting") & IIf(Len(sLoc) > 0, " - " & sLoc, "")

                            rdAppt.Value("Subject") = rd.Value("Subject")
                            rdAppt.Value("Location") = rd.Value("Location")
                        End If

                    End If
                End If
            End If
        Next

        'Sort by start date
        rdList.Sort("DateStart", True)

        ReleaseObject(oItems)

        If OutlookSrv.bDebug Then Me.AppendLog("GetAppointments-Result: " & rdAppt.DebugOutput)

        Return New dbResult("SUCCESS", rdAppt)
    End Function

    ''' <summary>
    ''' Lists the items of the tasks folder whose due date is on or before dTo. Each is converted by
    ''' GetTask and appended to Entities under the result packet.
    ''' </summary>
    Public Function GetTasks(dFrom As Date, dTo As Date, iMaxRows As Integer) As dbResult
        On Error GoTo EH
        GoTo Start
EH:
        DealError(Err.Description & " @ devOutlook.GetPresetTasks")
        Resume Next
Start:
        Dim rdTask As dbPacket = New dbPacket
        Dim rdList As dbPacket = rdTask("Entities", True)
        Dim rd As dbPacket
        Dim dDue As Date

        If Me.TestSession = False Then Return New dbResult("FAILURE", "NOTREADY")

        Dim oItems As RDOItems = oFoldTasks.Items

        If oItems Is Nothing Then
            Return New dbResult("FAILURE", "NOENTITY")
        End If

        Dim i As Integer
        Dim oTask As RDOTaskItem

        For i = 1 To oItems.Count
            On Error Resume Next
            oTask = CType(oItems.Item(i), RDOTaskItem)
            On Error GoTo EH

            ' A failed cast leaves oTask Nothing, since ReleaseObject cleared it, and that item is
            ' skipped.
            If oTask Is Nothing Then Continue For

            ' Reset so that a failed DueDate read under the resuming handler does not reuse the
            ' previous task's date.
            dDue = Nothing
            dDue = oTask.DueDate

            If dDue <= dTo Then
                rd = UCDatabase.StringToPacket(GetTask(oTask))
                rdList.Append(rd)
            End If

            ReleaseObject(oTask)
        Next

        ReleaseObject(oItems)

        Return New dbResult("SUCCESS", rdTask)
    End Function

    ''' <summary>
    ''' Lists fax, IM or voice messages from the messages folder, as selected by the Type field of
    ''' the filter packet. VOICE is the default when the filter cannot be parsed. Any other type
    ''' returns COMMANDNOTSUPPORTED. Each matching item is converted by GetMessage and appended to
    ''' Entities.
    ''' </summary>
    Public Function GetThreads(sFilter As String, iMaxRows As Integer, iPageNo As Integer) As dbResult
        On Error GoTo EH
        GoTo Start
EH:
        DealError(Err.Description & " @ devOutlook.GetThreads")
        Resume Next
Start:
        Dim rdFolder As dbPacket

        Dim sType As String = "VOICE"
        Dim dStart As Date

        Dim sMessageClass As String
        Dim sSubjectStart As String
        Dim sSubject As String

        Dim rdThread As dbPacket
        Dim FilterText As dbResult
        Dim i As Integer
        Dim iSubjectLen As Integer


        rdFolder = UCDatabase.StringToPacket(sFilter)
        rdThread = New dbPacket
        Dim rdList As dbPacket = rdThread("Entities", True)
        dStart = Now

        If Not rdFolder Is Nothing Then
            ' A parsed filter always replaces the VOICE default with its own Type value.
            sType = rdFolder.Value("Type")
        End If

        If Me.TestSession = False Then Return New dbResult("FAILURE", "NOTREADY")

        sType = UCase(sType)
        If sType = "FAX" Then
            sMessageClass = "IPM.FAX"
            sSubjectStart = "FAX: "

        ElseIf sType = "IM" Then
            sMessageClass = "IPM.IM"
            sSubjectStart = "IM: "

        ElseIf sType = "VOICE" Then
            sMessageClass = "IPM.VOICE"
            sSubjectStart = "VM: "
        Else
            Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
        End If
        sMessageClass = UCase(sMessageClass)

        If oFoldMessages Is Nothing Then
            Return New dbResult("FAILURE", "NOENTITY")
        End If
        Dim oItem As RDOMailClass
        Dim oItems As RDOItems


        oItems = oFoldMessages.Items

        If oItems Is Nothing Then
            Return New dbResult("FAILURE", "NOENTITY")
        End If

        iSubjectLen = Len(sSubjectStart)

        ' The scan ends at the first index that yields no item, or once three seconds have passed
        ' since dStart, whichever comes first.
        For i = 1 To Math.Max(oItems.Count, 500)
            On Error Resume Next
            oItem = oItems.Item(i)
            On Error GoTo EH

            If oItem Is Nothing Then Exit For
            If DateDiff(DateInterval.Second, dStart, Now) >= 3 Then Exit For

            sSubject = oItem.Subject

            ' An item qualifies either by message class, compared in upper case, or by the
            ' exact-case subject prefix. For example, with Type IM a message of class IPM.NOTE and
            ' subject "IM: hi" is included.
            If UCase(oItem.MessageClass) = sMessageClass Or Left(sSubject, iSubjectLen) = sSubjectStart Then

                rdFolder = UCDatabase.StringToPacket(GetMessage(oItem))
                rdList.Append(rdFolder)

            ElseIf sType = "VOICE" Then

                If InStr(sSubject, "] Message for ", CompareMethod.Text) Then
                    rdFolder = UCDatabase.StringToPacket(GetMessage(oItem))
                    rdList.Append(rdFolder)

                ElseIf InStr(sSubject, " Call from ", CompareMethod.Text) Then
                    rdFolder = UCDatabase.StringToPacket(GetMessage(oItem))
                    rdList.Append(rdFolder)
                End If
            End If
            ReleaseObject(oItem)
        Next

        ReleaseObject(oItems)

        Return New dbResult("SUCCESS", rdThread)
    End Function

    ''' <summary>
    ''' Lists messages the way GetThreads does and adds a TEXT type for plain notes, an optional
    ''' From filter run as a Restrict query, and a lookup of one message by ThreadMessageId when the
    ''' type is not recognised. The scan here has no time limit.
    ''' </summary>
    Public Function GetMessages(sFilter As String, iMaxRows As Integer, iPageNo As Integer) As dbResult
        On Error GoTo EH
        GoTo Start
EH:
        DealError(Err.Description & " @ devOutlook.GetMessages")
        Resume Next
Start:
        Dim rdFolder As dbPacket = UCDatabase.StringToPacket(sFilter)
        Dim rdThread As dbPacket
        Dim sType As String = "IM"
        Dim sUserAddress As String = ""
        Dim rdMessages As dbPacket = New dbPacket
        Dim rdList As dbPacket = rdMessages("Entities", True)
        Dim rdMessage As dbPacket
        Dim sThreadMessageId As String = ""
        Dim sMessageClass As String
        Dim iSubjectLen As Integer
        Dim sSubjectStart As String
        Dim sSubject As String
        Dim i As Integer
        Dim oMessage As RDOMailClass
        Dim oItems As RDOItems

        If Not rdFolder Is Nothing Then
            sType = rdFolder.Value("Type")
            sUserAddress = UCase(rdFolder.Value("From"))
        End If

        If Me.TestSession = False Then Return New dbResult("FAILURE", "NOTREADY")

        Select Case UCase(sType)
            Case "FAX"
                sMessageClass = "IPM.FAX"
                sSubjectStart = "FAX: "
            Case "IM"
                sMessageClass = "IPM.IM"
                sSubjectStart = "IM: "
            Case "VOICE"
                sMessageClass = "IPM.VOICE"
                sSubjectStart = "VM: "
            Case "TEXT"
                sMessageClass = "IPM.NOTE"
                ' With an empty prefix, iSubjectLen is 0, Left returns "" and equals "", so for
                ' TEXT every message in the folder passes the prefix test, not just IPM.NOTE
                ' items.
                sSubjectStart = ""
            Case Else
                sMessageClass = ""
                sSubjectStart = ""
                ' An unknown Type is accepted only when the filter names one message through
                ' ThreadMessageId. Without it the call is rejected.
                sThreadMessageId = rdFolder.Value("ThreadMessageId")

                If Len(sThreadMessageId) = 0 Then Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")

        End Select

        oItems = Me.oFoldMessages.Items
        If oItems Is Nothing Then

            Return New dbResult("FAILURE", "NOENTITY")
        End If


        If Len(sThreadMessageId) > 0 Then
            On Error Resume Next
            oMessage = Nothing
            ' A failed lookup leaves oMessage Nothing, and GetMessage then returns Nothing for it.
            oMessage = oMapiSess.GetItemFromID(sThreadMessageId)
            On Error GoTo EH
            rdMessage = UCDatabase.StringToPacket(GetMessage(oMessage))

            rdList.Append(rdMessage)

        Else
            If Len(sUserAddress) > 0 Then
                ' Single quotes in the address are doubled so that they stay inside the quoted
                ' literal of the Restrict query. For example, O'NEIL becomes O''NEIL. The address
                ' was upper-cased when it was read. The restricted collection, ordered newest
                ' first, replaces oItems for the scan.
                oItems = oItems.Restrict("select * from Folder where (""http://schemas.microsoft.com/mapi/proptag/0x5d02001f"" = '" & Replace(sUserAddress, "'", "''") & "') order by ReceivedTime desc")
            End If

            iSubjectLen = Len(sSubjectStart)

            For i = 1 To Math.Max(oItems.Count, 500)
                On Error Resume Next
                oMessage = oItems.Item(i)
                On Error GoTo EH

                If oMessage Is Nothing Then Exit For

                ' The 120-character copy is used only for the voice substring tests. The class and
                ' prefix test reads the full subject.
                sSubject = Left(oMessage.Subject, 120)

                If UCase(oMessage.MessageClass) = sMessageClass Or Left(oMessage.Subject, iSubjectLen) = sSubjectStart Then

                    rdMessage = UCDatabase.StringToPacket(GetMessage(oMessage))
                    rdList.Append(rdMessage)
                ElseIf UCase(sType) = "VOICE" Then
                    If InStr(sSubject, "] Message for ", CompareMethod.Text) Then
                        rdMessage = UCDatabase.StringToPacket(GetMessage(oMessage))
                        rdList.Append(rdMessage)
                    ElseIf InStr(sSubject, " Call from ", CompareMethod.Text) Then
                        rdMessage = UCDatabase.StringToPacket(GetMessage(oMessage))
                        rdList.Append(rdMessage)
                    End If
                End If
                ReleaseObject(oMessage)
            Next
        End If

        ReleaseObject(oItems)

        Return New dbResult("SUCCESS", rdMessages)
    End Function

    Public Function CheckRunning(Start As Boolean) As Boolean
        On Error GoTo EH
        Return False
EH:
        DealError(Err.Description & " @ devOutlook.CheckRunning")
        Resume Next
        If Start Then

            On Error Resume Next
            If oOutlook Is Nothing Then
                oOutlook = GetObject(, "Outlook.application")
            End If
            If oOutlook Is Nothing Then
                oOutlook = CreateObject("Outlook.application")
            End If
            On Error GoTo EH

            If oMapiSess Is Nothing Then
                oMapiSess = New RDOSession
                oMapiSess.Logon(Profile)
            End If
        End If
    End Function

    ''' <summary>
    ''' Fetches one contact by store entry ID and returns it inside a result packet. Only the type
    ''' "CONTACT", in any case, is handled, and any other type returns COMMANDNOTSUPPORTED.
    ''' </summary>
    Public Function GetContactData(sType As String, sContactId As String) As dbResult
        On Error GoTo EH
        GoTo Start
EH:
        DealError(Err.Description & " @ devOutlook.GetContactData")
        Resume Next
Start:
        Dim oContact As Object = Nothing
        Dim rdContact As dbPacket


        Dim rdResult As dbPacket = New dbPacket

        If UCase(sType) = "CONTACT" Then
            ' A bad ID leaves oContact Nothing. GetContact then returns Nothing, and the call
            ' reports NODATA.
            On Error Resume Next
            oContact = oMapiSess.GetMessageFromID(sContactId)
            On Error GoTo EH

            rdContact = GetContact(CType(oContact, RDOContactItem))
            ReleaseObject(oContact)

            If rdContact IsNot Nothing AndAlso rdContact.Valid Then
                rdResult.Append(rdContact)
                Return New dbResult("SUCCESS", rdResult)
            Else
                Return New dbResult("FAILURE", "NODATA")
            End If

        End If
        Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
    End Function

    ''' <summary>
    ''' Dispatches UI actions by case-insensitive name. The ID-based actions fall through to a final
    ''' check that reports SUCCESS when a contact ID was given and MISSINGPARAMETER when it was
    ''' empty. CREATE CONTACT reports SUCCESS whatever the ID.
    ''' </summary>
    Public Overloads Function DoAction(sAction As String, sContactId As String,
                        Values As String) As String
        On Error GoTo EH
        GoTo Start
EH:
        DealError(Err.Description & " @ devOutlook.DoAction")
        Resume Next
Start:
        Dim rd As dbPacket = UCDatabase.StringToPacket(Values)

        Select Case UCase(sAction)
            Case "SHOW CONTACT", "SHOWCONTACT"
                If bAsynchPop Then
                    ' The contact window opens on a new thread, and the call returns without
                    ' waiting for it.
                    Dim oContactThread As New Thread(New ParameterizedThreadStart(AddressOf DisplayContact))

                    ' The apartment state has to be set before Start, and the COM UI call in
                    ' DisplayContact runs in that single-threaded apartment.
                    oContactThread.SetApartmentState(ApartmentState.STA)
                    oContactThread.Start(sContactId)

                Else
                    ' When called off the main form's UI thread, the same call is posted to that
                    ' thread with BeginInvoke and PENDING is returned at once. On the UI thread
                    ' the reposted call finds InvokeRequired False and shows the contact directly.
                    If Not OutlookSrv.gfrmMain Is Nothing AndAlso OutlookSrv.gfrmMain.InvokeRequired Then
                        If OutlookSrv.bDebug Then Me.AppendLog("4:" & OutlookSrv.gfrmMain.InvokeRequired)

                        OutlookSrv.gfrmMain.BeginInvoke(New Delegate_DoAction(AddressOf DoAction),
                                                New Object() {sAction, sContactId, Values})

                        Return New dbResult("PENDING").OuterXml
                    Else
                        If OutlookSrv.bDebug Then Me.AppendLog("5:" & OutlookSrv.gfrmMain.InvokeRequired)
                        Me.DisplayContact(sContactId)
                    End If
                End If

            Case "CREATE MAIL MESSAGE"
                Me.CreateMail(sContactId)

            Case "CREATE APPOINTMENT", "CREATEAPPOINTMENT"
                Me.CreateAppointment(sContactId)

            Case "CREATE CONTACT", "CREATECONTACT"
                ' Opens a new contact prefilled from the Values packet. Nothing is saved here.
                Me.NewContact(rd)
                Return New dbResult("SUCCESS").OuterXml
        End Select

        If Len(sContactId) > 0 Then
            Return New dbResult("SUCCESS").OuterXml
        Else
            Return New dbResult("FAILURE", "MISSINGPARAMETER").OuterXml
        End If

    End Function

    ''' <summary>
    ''' Opens the contact window for the entry ID carried in state, which is typed Object so that it
    ''' fits ParameterizedThreadStart. It runs either on the thread made by DoAction or on the UI
    ''' thread.
    ''' </summary>
    Public Sub DisplayContact(state As Object)
        If OutlookSrv.bDebug Then Me.AppendLog("7:" & state)

        On Error GoTo EH
        GoTo Start
EH:
        Dim s As String = Err.Description
        Me.AppendLog("E: " & s)
        DealError(s & " @ DisplayContact")
        Resume Next
DisplayFailed:
        Dim bFailed As Boolean = True
        Resume Next
Start:
        Dim sId As String = state
        Dim oControl As Control
        Dim oContact As RDOContactItem
        Dim oAttach As RDOAttachment
        Dim oAttachments As RDOAttachments

        If OutlookSrv.bDebug Then Me.AppendLog("Thread:" & Thread.CurrentThread.ManagedThreadId)
        If OutlookSrv.bDebug Then Me.AppendLog("8:" & sId)
        ' A lookup that fails goes to EH and resumes with oContact still Nothing, which makes the
        ' method exit just below.
        oContact = CType(Me.oMapiSess.GetMessageFromID(sId), RDOContactItem)
        If OutlookSrv.bDebug Then Me.AppendLog("9:" & oContact.EntryID)

        If oContact Is Nothing Then Exit Sub

        ' If the first Display raises an error, the DisplayFailed handler sets bFailed and resumes,
        ' so Display is called a second time. If the first call succeeds, bFailed keeps its default
        ' of False and the second call is skipped.
        On Error GoTo DisplayFailed
        If OutlookSrv.bDebug Then Me.AppendLog("10")
        oContact.Display()
        If OutlookSrv.bDebug Then Me.AppendLog("11: " & bFailed)
        If bFailed Then oContact.Display()
        If OutlookSrv.bDebug Then Me.AppendLog("12")

        On Error GoTo EH
        Me.ReleaseObject(oContact)
    End Sub

    ''' <summary>
    ''' Opens a new, unsent message from the messages folder, addressed to the first email address
    ''' of the contact with entry ID sId as found by GetName. The recipients are resolved before the
    ''' window is shown, and the user sends it.
    ''' </summary>
    Public Sub CreateMail(sId As String)
        On Error GoTo EH
        GoTo Start
EH:
        DealError(Err.Description & " @ CreateMail")
        Resume Next
Start:
        Dim oMessage As RDOMailClass
        Dim oRDs As RDORecipients

        oMessage = Me.oFoldMessages.Items.Add()
        oRDs = oMessage.Recipients()
        oRDs.Add(GetName(sId))

        oRDs.ResolveAll()
        oMessage.Display()

        ReleaseObject(oRDs)
        ReleaseObject(oMessage)
    End Sub

    ''' <summary>
    ''' Opens a new calendar item with the contact's email address as a resolved recipient. The item
    ''' is shown but not saved.
    ''' </summary>
    Public Sub CreateAppointment(sId As String)
        On Error GoTo EH
        GoTo Start
EH:
        DealError(Err.Description & " @ CreateAppointment")
        Resume Next
Start:
        Dim oAppt As RDOAppointmentItem
        Dim oRDs As RDORecipients

        oAppt = CType(Me.oFoldAppointments.Items.Add(), RDOAppointmentItem)
        oRDs = oAppt.Recipients

        oRDs.Add(GetName(sId))
        oRDs.ResolveAll()
        oAppt.Display()

        ReleaseObject(oRDs)
        ReleaseObject(oAppt)
    End Sub

    ''' <summary>
    ''' Opens a new, unsaved contact form with a phone number and city taken from the packet. A
    ''' StdTown starting with "MOBILE" in any case, such as "Mobile", stores DisplayTel as the
    ''' mobile number. Any other value stores it as the business number, and StdTown is always
    ''' written as the business city.
    ''' </summary>
    Private Sub NewContact(ByVal rd As dbPacket)
        On Error GoTo EH
        GoTo Start
EH:
        DealError(Err.Description & " @ NewContact")
        Resume Next
Start:

        Dim oContact As RDOContactItem
        Dim oItems As RDOItems

        Dim sPhoneNo As String
        Dim sArea As String

        ' A Nothing packet is replaced by an empty one, so the Value reads below return empty
        ' strings instead of failing.
        If rd Is Nothing Then rd = New dbPacket

        sPhoneNo = rd.Value("DisplayTel")
        oItems = oFoldContacts.Items
        oContact = CType(oItems.Add(), RDOContactItem)

        sArea = rd.Value("StdTown")
        If UCase(Left(sArea, 6)) = "MOBILE" Then
            oContact.MobileTelephoneNumber = sPhoneNo
        Else
            oContact.BusinessTelephoneNumber = sPhoneNo
        End If
        oContact.BusinessAddressCity = sArea

        oContact.Display()

        ReleaseObject(oItems)
        ReleaseObject(oContact)
    End Sub

    ''' <summary>
    ''' Returns Email1Address of the item with the given entry ID, or "" for an empty ID or an item
    ''' that cannot be found. Appending "" turns a Nothing address into "". The item is kept in
    ''' objLastContact, so repeated calls for the same ID fetch it only once.
    ''' </summary>
    Private Function GetName(id As String) As String
        On Error GoTo EH
        GoTo Start
EH:
        DealError(Err.Description & " @ GetName")
        Resume Next
Start:

        If Len(id) = 0 Then Return ""

        If objLastContact Is Nothing Then
            objLastContact = Me.oMapiSess.GetItemFromID(id)
        Else
            If objLastContact.EntryID <> id Then

                ReleaseObject(objLastContact)
                objLastContact = Me.oMapiSess.GetItemFromID(id)
            End If
        End If
        If objLastContact Is Nothing Then Return ""

        Return objLastContact.Email1Address & ""
    End Function
    ''' <summary>
    ''' Returns one contact per call in a pull protocol. In state "START", a call primes the source
    ''' and returns SUCCESS with no record. Later calls return each contact in turn, IGNORE for
    ''' items that are neither contacts nor address entries, and an Eof=1 packet at the end or after
    ''' CacheStop. Example: a folder of two contacts gives CacheStart SUCCESS, then contact 1,
    ''' contact 2, and Eof=1.
    ''' </summary>
    Public Function CacheRecord() As dbResult
        ' A Static local in an instance method keeps its value per instance between calls. It
        ' marks whether the next fetch is the first (GetFirst) or a later one (GetNext).
        Static Index As Long
        Dim FldEnum As IEnumerator

        Dim sError As String = ""
        Dim oItem As Object = Nothing
        Dim FlEnum As IEnumerator
        Dim iNextCount As Integer
        Dim FlDef As RDOFolder

        On Error GoTo EH
        GoTo Start
EH:
        sError = Err.Description
        DealError(sError & " @ devOutlook.CacheRecordReal")
        Resume Next
Start:
        Dim rdOutput As dbPacket = Nothing
        If CacheState = "START" Then
            ReleaseObject(oCacheContacts)
            ' A contacts folder whose default class is the GAL contacts class is served from the
            ' address book's global list. Any other folder is served from its own items.
            If oFoldContacts.DefaultMessageClass = "IPM.Contact.GalContacts" Then

                oCacheContacts = oMapiSess.AddressBook.GAL.AddressEntries
            Else

                oCacheContacts = Me.oFoldContacts.Items
            End If

            CacheState = "RUN"
            Index = 1

            If oCacheContacts Is Nothing Then Return New dbResult("FAILURE", "NOTAVAILABLE")

            Return New dbResult("SUCCESS")
        End If


        ' Errors stay suppressed for the rest of the method. A failed GetFirst or GetNext leaves
        ' oItem Nothing, which is reported as end of data.
        On Error Resume Next
        oItem = Nothing

        If oFoldContacts.DefaultMessageClass = "IPM.Contact.GalContacts" Then
            If Index = 1 Then
                oItem = oCacheContacts.GetFirst
            Else
                oItem = oCacheContacts.GetNext
            End If

        Else
            If Index = 1 Then
                oItem = oCacheContacts.GetFirst
            Else
                oItem = oCacheContacts.GetNext
            End If
        End If

        ' After CacheStop the enumeration has been released. The fetch above then yields nothing,
        ' and the pass ends here with state "END".
        If CacheState = "TERMINATE" Or oItem Is Nothing Then
            ReleaseObject(oItem)
            ReleaseObject(oCacheContacts)

            CacheState = "END"

            Return New dbResult("SUCCESS", New dbPacket("Packet", "Eof=1"))
        End If
        Index += 1
        If TypeOf oItem Is RDOContactItem Then
            rdOutput = GetContact(CType(oItem, RDOContactItem))
        ElseIf TypeOf oItem Is RDOAddressEntry Then
            rdOutput = GetContact(CType(oItem, RDOAddressEntry))
        End If

        ReleaseObject(oItem)

        If rdOutput Is Nothing Then Return New dbResult("IGNORE")

        Return New dbResult("SUCCESS", rdOutput)
    End Function

    ''' <summary>
    ''' Turns a contact item into a "Contact" packet with names, job fields, phones, business fax
    ''' and address, web page, emails and a photo marker. Phones are numbered Phone1, Phone2 and so
    ''' on in Legacy mode and grouped by kind otherwise. SectionAdd skips every empty value, so
    ''' absent fields leave no node.
    ''' </summary>
    Private Function GetContact(ByRef oContact As RDOContactItem, Optional Legacy As Boolean = False) As dbPacket
        On Error GoTo EH
        GoTo Start
EH:
        DealError(Err.Description & " @ devOutlook.GetContact")
        Resume Next
Start:

        Dim rdContact As dbPacket = New dbPacket("Contact")
        Dim rdAddress As dbPacket
        Dim sPhone As Object
        Dim oAttachments As RDOAttachments
        Dim oAttach As RDOAttachment
        Dim i As Integer
        Dim iTelNo As Integer

        If oContact Is Nothing Then Return Nothing

        rdContact.Value("Id", True) = oContact.EntryID
        ' A BCM account item stores the organisation in FullName. That value becomes CompanyName
        ' and no ContactName is written.
        If UCase(oContact.MessageClass) = "IPM.CONTACT.BCM.ACCOUNT" Then

            rdContact.Value("CompanyName", True) = Trim(oContact.FullName)
        Else

            rdContact.Value("CompanyName", True) = Trim(oContact.CompanyName)
            rdContact.Value("ContactName", True) = Trim(oContact.FullName)

        End If
        rdContact.Value("Id", True) = oContact.EntryID
        rdContact.Value("Department") = oContact.Department
        rdContact.Value("Position") = oContact.JobTitle
        rdContact.Value("AssistantName") = oContact.AssistantName
        rdContact.Value("Notes") = oContact.Body

        ' Legacy numbering counts only the non-empty numbers, in the fixed order primary,
        ' business, business 2, home, home 2, mobile, other. For example, a contact with only
        ' business and mobile numbers gets Phone1 for business and Phone2 for mobile.
        If Legacy Then
            iTelNo = 0
            sPhone = FixNumber(oContact.PrimaryTelephoneNumber)
            If Len(sPhone) > 0 Then
                iTelNo += 1
                SectionAdd(rdContact, "Telephone", "Phone" & iTelNo, sPhone)
            End If

            sPhone = FixNumber(oContact.BusinessTelephoneNumber)
            If Len(sPhone) > 0 Then
                iTelNo += 1
                SectionAdd(rdContact, "Telephone", "Phone" & iTelNo, sPhone)
            End If

            sPhone = FixNumber(oContact.Business2TelephoneNumber)
            If Len(sPhone) > 0 Then
                iTelNo += 1
                SectionAdd(rdContact, "Telephone", "Phone" & iTelNo, sPhone)
            End If
            sPhone = FixNumber(oContact.HomeTelephoneNumber)
            If Len(sPhone) > 0 Then
                iTelNo += 1
                SectionAdd(rdContact, "Telephone", "Phone" & iTelNo, sPhone)
            End If
            sPhone = FixNumber(oContact.Home2TelephoneNumber)
            If Len(sPhone) > 0 Then
                iTelNo += 1
                SectionAdd(rdContact, "Telephone", "Phone" & iTelNo, sPhone)
            End If
            sPhone = FixNumber(oContact.MobileTelephoneNumber)
            If Len(sPhone) > 0 Then
                iTelNo += 1
                SectionAdd(rdContact, "Telephone", "Phone" & iTelNo, sPhone)
            End If
            sPhone = FixNumber(oContact.OtherTelephoneNumber)
            If Len(sPhone) > 0 Then
                iTelNo += 1
                SectionAdd(rdContact, "Telephone", "Phone" & iTelNo, sPhone)
            End If
        Else

            ' In grouped mode several numbers can share one kind. Primary, business and business 2
            ' all become Business nodes under Telephone.
            SectionAdd(rdContact, "Telephone", "Business", FixNumber(oContact.PrimaryTelephoneNumber))
            SectionAdd(rdContact, "Telephone", "Business", FixNumber(oContact.BusinessTelephoneNumber))
            SectionAdd(rdContact, "Telephone", "Business", FixNumber(oContact.Business2TelephoneNumber))

            SectionAdd(rdContact, "Telephone", "Home", FixNumber(oContact.HomeTelephoneNumber))
            SectionAdd(rdContact, "Telephone", "Home", FixNumber(oContact.Home2TelephoneNumber))
            SectionAdd(rdContact, "Telephone", "Mobile", FixNumber(oContact.MobileTelephoneNumber))
            SectionAdd(rdContact, "Telephone", "Other", FixNumber(oContact.OtherTelephoneNumber))

        End If

        SectionAdd(rdContact, "Fax", "Business", FixNumber(oContact.BusinessFaxNumber))
        rdContact.Value("Country") = oContact.BusinessAddressCountry & ""

        rdAddress = New dbPacket("Address")
        SectionAdd(rdAddress, "Business", "Street", oContact.BusinessAddressStreet)
        SectionAdd(rdAddress, "Business", "Town", oContact.BusinessAddressCity)
        SectionAdd(rdAddress, "Business", "District", oContact.BusinessAddressState)
        SectionAdd(rdAddress, "Business", "PostCode", oContact.BusinessAddressPostalCode)

        rdContact.Append(rdAddress)

        SectionAdd(rdContact, "Web", "Home", oContact.WebPage)

        ' Email1Address is used only when it contains "@". Otherwise a named MAPI property read
        ' through Fields is used instead.
        If InStr(oContact.Email1Address, "@") > 0 Then
            SectionAdd(rdContact, "", "Email", oContact.Email1Address & "")
        Else
            SectionAdd(rdContact, "", "Email", oContact.Fields("http://schemas.microsoft.com/mapi/id/{00062004-0000-0000-C000-000000000046}/8084001F") & "")
        End If

        If InStr(oContact.Email2Address, "@") > 0 Then SectionAdd(rdContact, "", "Email", oContact.Email2Address & "")
        If InStr(oContact.Email3Address, "@") > 0 Then SectionAdd(rdContact, "", "Email", oContact.Email3Address & "")


        oAttachments = oContact.Attachments

        If oAttachments.Count = 0 Then

        Else

            For i = 1 To oAttachments.Count
                oAttach = oAttachments.Item(i)

                ' The "xxx" prefix keeps short or empty names from matching. For an empty name,
                ' Right would return "", and InStr finds an empty string at position 1. With the
                ' prefix, "xxx" is not found in the extension list. A name such as "face.PNG"
                ' matches because the compare is text-based.
                If UCase(oAttach.DisplayName) = "CONTACTPHOTO" Or
                        InStr(".jpg,.png,.bmp", Right("xxx" & oAttach.DisplayName, 4), CompareMethod.Text) Then

                    ' Stores a "Photo:" plus entry ID marker instead of the image. GetPicture
                    ' strips that prefix, finds the same item and saves the attachment.
                    rdContact.Value("Photo") = "Photo:" & oContact.EntryID

                    Exit For
                End If

                ReleaseObject(oAttach)
            Next

        End If
        ReleaseObject(oAttachments)
        Return rdContact
    End Function

    ''' <summary>
    ''' Builds the same "Contact" packet from a global address list entry. The Id is prefixed with
    ''' "GAL:" so it cannot be mistaken for a store entry ID. Only business and mobile phones, the
    ''' postal address and an SMTP address containing "@" are carried.
    ''' </summary>
    Private Function GetContact(ByRef oContact As RDOAddressEntry, Optional Legacy As Boolean = False) As dbPacket
        On Error GoTo EH
        GoTo Start
EH:
        DealError(Err.Description & " @ devOutlook.GetContact2")
        Resume Next
Start:

        Dim rdContact As dbPacket = New dbPacket("Contact")
        Dim rdAddress As dbPacket

        If oContact Is Nothing Then Return Nothing

        rdContact.Value("Id", True) = "GAL:" & oContact.EntryID
        rdContact.Value("CompanyName", True) = Trim(oContact.CompanyName)
        rdContact.Value("ContactName", True) = Trim(oContact.Name)
        rdContact.Value("Department") = oContact.Department
        rdContact.Value("Position") = oContact.JobTitle
        rdContact.Value("AssistantName") = oContact.AssistantName
        rdContact.Value("Notes") = oContact.Comments

        If Legacy Then
            Dim iTelNo As Integer = 0

            Dim sPhone As Object

            sPhone = FixNumber(oContact.BusinessTelephoneNumber)
            If Len(sPhone) > 0 Then
                iTelNo += 1
                SectionAdd(rdContact, "Telephone", "Phone" & iTelNo, sPhone)
            End If

            sPhone = FixNumber(oContact.MobileTelephoneNumber)
            If Len(sPhone) > 0 Then
                iTelNo += 1
                SectionAdd(rdContact, "Telephone", "Phone" & iTelNo, sPhone)
            End If

        Else

            SectionAdd(rdContact, "Telephone", "Business", FixNumber(oContact.BusinessTelephoneNumber))
            SectionAdd(rdContact, "Telephone", "Mobile", FixNumber(oContact.MobileTelephoneNumber))

        End If

        rdAddress = New dbPacket("Address")
        SectionAdd(rdAddress, "Business", "Street", oContact.StreetAddress)
        SectionAdd(rdAddress, "Business", "Town", oContact.City)
        SectionAdd(rdAddress, "Business", "District", oContact.StateOrProvince)
        SectionAdd(rdAddress, "Business", "PostCode", oContact.PostalCode)
        rdContact.Append(rdAddress)


        If InStr(oContact.SMTPAddress, "@") > 0 Then SectionAdd(rdContact, "", "Email", oContact.SMTPAddress & "")

        Return rdContact
    End Function

    ''' <summary>
    ''' Adds a named child holding sValue, either under a section node that Item(sSection, True)
    ''' creates on first use or straight under Flds when sSection is empty. Empty values add
    ''' nothing. Example: ("Telephone", "Mobile", "0123") gives Flds/Telephone/Mobile = "0123". Each
    ''' call appends, so repeated names give repeated nodes.
    ''' </summary>
    Private Sub SectionAdd(ByRef Flds As dbPacket, sSection As String,
                              sName As String, sValue As String)
        On Error GoTo EH
        GoTo Start
EH:
        DealError(Err.Description & " @ devOutlook.SectionAdd")
        Resume Next
Start:
        Dim fld As dbPacket
        Dim rdValue As dbPacket

        If Len(sValue) = 0 Then Exit Sub

        rdValue = New dbPacket(sName)
        rdValue.InnerText = sValue

        If Len(sSection) > 0 Then
            fld = Flds.Item(sSection, True)
            fld.Append(rdValue)
        Else
            Flds.Append(rdValue)
        End If
    End Sub

    ''' <summary>
    ''' Turns a calendar item into an "Appointment" packet XML string. Tentative and busy map to
    ''' "Busy", out of office and working elsewhere map to "Away", and anything else maps to
    ''' "Available". GetAppointments relies on that mapping for presence.
    ''' </summary>
    Private Function GetAppointment(ByRef oAppt As RDOAppointmentItem) As String

        On Error GoTo EH
        GoTo Start
EH:
        DealError(Err.Description & " @ devOutlook.GetAppointment")
        Resume Next
Start:
        Dim rdAppt As dbPacket = New dbPacket("Appointment")


        rdAppt.Value("Id", True) = oAppt.EntryID

        If oAppt.AllDayEvent Then rdAppt.Value("AllDay") = "1"

        Select Case oAppt.BusyStatus
            Case rdoBusyStatus.olTentative, rdoBusyStatus.olBusy
                rdAppt.Value("BusyState") = "Busy"

            Case rdoBusyStatus.olOutOfOffice, rdoBusyStatus.olWorkingElsewhere
                rdAppt.Value("BusyState") = "Away"

            Case Else
                rdAppt.Value("BusyState") = "Available"
        End Select

        rdAppt.Value("Category") = oAppt.Categories
        rdAppt.Value("DateStart") = oAppt.Start
        rdAppt.Value("DateEnd") = oAppt.End
        rdAppt.Value("Duration") = oAppt.Duration
        rdAppt.Value("Urgent") = oAppt.Importance

        ' Any sensitivity above normal hides the details. The subject becomes "Appointment", and
        ' no location or body is written.
        If oAppt.Sensitivity > 0 Then
            rdAppt.Value("Subject") = "Appointment"

        Else
            rdAppt.Value("Subject") = oAppt.Subject
            rdAppt.Value("Location") = oAppt.Location

            rdAppt.Value("Body") = Left(oAppt.Body, 100)
        End If

        ' Titles take three forms: "start->end:  subject" for all-day events over several days,
        ' "start:  subject" for a single all-day date, and "start, short time:  subject" for timed
        ' entries.
        If oAppt.AllDayEvent Then

            If oAppt.Start.Date <> oAppt.End.Date Then

                rdAppt.Value("Title") =
                            NiceDateTime(oAppt.Start, True) & "->" & NiceDateTime(oAppt.End, True) & ":  " &
                            rdAppt.Value("Subject")

            Else
                rdAppt.Value("Title") = NiceDateTime(oAppt.Start, True) & ":  " & rdAppt.Value("Subject")
            End If

        Else

            rdAppt.Value("Title") = NiceDateTime(oAppt.Start, True) & ", " & Format(oAppt.Start, "t") & ":  " &
                                rdAppt.Value("Subject")
        End If

        ' Only a plain IPM.APPOINTMENT class gives "AA". Meeting and other derived classes give
        ' "AU".
        If UCase(oAppt.MessageClass) = "IPM.APPOINTMENT" Then
            rdAppt.Value("ClassType") = "AA"
        Else
            rdAppt.Value("ClassType") = "AU"
        End If

        Return rdAppt.OuterXml
    End Function

    ''' <summary>
    ''' Turns a task into a "Task" packet XML string. The due date is preferred, and the start date
    ''' is used when no due date is set. The date also heads the Title.
    ''' </summary>
    Private Function GetTask(ByRef oTask As RDOTaskItem) As String

        On Error GoTo EH
        GoTo Start
EH:
        DealError(Err.Description & " @ devOutlook.GetTask")
        Resume Next
Start:

        Dim rdTask As dbPacket = New dbPacket("Task")

        Dim dDue As Date = Nothing

        dDue = oTask.DueDate        'Get due date - preferred
        If dDue = Nothing Then dDue = oTask.StartDate

        rdTask.Value("Id", True) = oTask.EntryID
        rdTask.Value("Category") = oTask.Categories
        rdTask.Value("Urgent") = oTask.Importance
        rdTask.Value("Name") = oTask.Subject
        rdTask.Value("Date") = dDue
        rdTask.Value("Subject") = oTask.Subject

        rdTask.Value("Body") = oTask.Body


        ' Only an IPM.NOTE class gives "TT". Ordinary task items get "TU".
        If UCase(oTask.MessageClass) = "IPM.NOTE" Then
            rdTask.Value("ClassType") = "TT"
        Else
            rdTask.Value("ClassType") = "TU"
        End If

        rdTask.Value("Title") = NiceDateTime(dDue, True) & ":  " & oTask.Subject

        Return rdTask.OuterXml
    End Function

    ''' <summary>
    ''' Turns a message into a "Message" packet XML string. It returns Nothing for a missing item or
    ''' one without an entry ID. The entry ID is written as both Id and ThreadMessageId, which
    ''' GetMessages accepts back for a single-message lookup.
    ''' </summary>
    Private Function GetMessage(ByRef oMsg As RDOMailClass) As String
        On Error GoTo EH
        GoTo Start
EH:
        DealError(Err.Description & " @ devOutlook.GetMessage")
        Resume Next
Start:
        Dim rdMsg As dbPacket = New dbPacket("Message")
        Dim sMsg As String

        If oMsg Is Nothing Then Return Nothing
        If Len(oMsg.EntryID) = 0 Then Return Nothing

        rdMsg.Value("Id", True) = oMsg.EntryID
        rdMsg.Value("ThreadMessageId", True) = oMsg.EntryID
        rdMsg.Value("Category") = oMsg.Categories
        rdMsg.Value("Urgent") = oMsg.Importance

        sMsg = Left(oMsg.Subject, 250)
        ' Repeated passes are needed because one Replace pass only halves each run of spaces. "a
        ' b" becomes "a  b" and then "a b".
        While InStr(sMsg, "  ") > 0
            sMsg = Replace(sMsg, "  ", " ")
        End While
        rdMsg.Value("Title") = sMsg

        rdMsg.Value("Subject") = oMsg.Subject
        rdMsg.Value("Created") = oMsg.CreationTime
        ' The received time is stored in UTC.
        rdMsg.Value("Sent") = oMsg.ReceivedTime.ToUniversalTime

        rdMsg.Value("CreateUser\ShortName") = oMsg.SenderEmailAddress
        rdMsg.Value("CreateUser\Name") = oMsg.SenderName

        If oMsg.Sent Then

            rdMsg.Value("Sent") = oMsg.ReceivedTime.ToUniversalTime
        End If

        ' Bodies over 1000 characters are cut to 1000 and given "...".
        If oMsg.Body.Length > 1000 Then
            rdMsg.Value("Body") = Left(oMsg.Body, 1000) & "..."
        Else
            rdMsg.Value("Body") = oMsg.Body
        End If


        ' ClassType is first taken from the message class and then overridden by a subject prefix.
        ' For example, class IPM.NOTE with subject "VM: call" first gets "MU" and ends as "MV".
        ' Class IPM.IM gives "IM", while the subject prefix "IM: " gives "MI".
        Select Case UCase(oMsg.MessageClass)
            Case "IPM.IM"
                rdMsg.Value("ClassType") = "IM"
            Case "IPM.FAX", "IPM.NOTE.FAX"
                rdMsg.Value("ClassType") = "MF"
            Case "IPM.VOICEMAIL", "IPM.NOTE.VOICEMAIL"
                rdMsg.Value("ClassType") = "MV"
            Case Else
                rdMsg.Value("ClassType") = "MU"
        End Select

        Select Case UCase(Left(oMsg.Subject, 4))
            Case "IM: "
                rdMsg.Value("ClassType") = "MI"
            Case "FAX:"
                rdMsg.Value("ClassType") = "MF"
            Case "VM: "
                rdMsg.Value("ClassType") = "MV"

        End Select

        Return rdMsg.OuterXml
    End Function

    ''' <summary>
    ''' Finds a folder by upper-cased name, depth first. With no root, it walks each store, or only
    ''' the one named by Store, and returns the first hit. Under a root, a name containing "\" must
    ''' equal "STORE\FOLDER" or "PARENT\FOLDER", and any other name must equal the folder's own
    ''' name. sRootName feeds only the debug log.
    ''' </summary>
    Private Function RecursiveFind(ByVal root As RDOFolder, sRootName As String, ByVal Folder As String) As Object
        Dim oFolders As Object
        Dim sName As String
        Dim iFoldCount As Long
        Dim i As Long

        On Error GoTo EH
        GoTo Start
EH:
        DealError(Err.Description & " @ devOutlook.RecursiveFind")
        Resume Next
Start:
        Dim oResult As RDOFolder = Nothing


        If OutlookSrv.bDebug Then Me.AppendLog("Recursive: " & sRootName & "," & Folder)

        ' Bracketed names and "NONE" mean that no folder is wanted, so nothing is searched.
        If Left(Folder, 1) = "(" Then Return Nothing
        If UCase(Folder) = "NONE" Then Return Nothing

        If root Is Nothing Then

            Dim iStore As Integer
            For iStore = 1 To oMapiSess.Stores.Count

                If Len(Store) = 0 OrElse Store = UCase(oMapiSess.Stores(iStore).Name) Then
                    oResult = CType(RecursiveFind(oMapiSess.Stores(iStore).RootFolder,
                                        "\" & oMapiSess.Stores(iStore).Name, Folder), RDOFolder)

                    If Not oResult Is Nothing Then Return oResult
                End If
            Next

            Return oResult
        End If

        Dim oRet As Object = Nothing

        oFolders = root.Folders
        If oFolders Is Nothing Then Return Nothing

        iFoldCount = oFolders.Count

        For i = 1 To iFoldCount
            On Error Resume Next
            sName = ""
            sName = oFolders(i).Name
            On Error GoTo EH

            ' Unnamed folders and the listed system folders are neither matched nor descended
            ' into.
            If Len(sName) = 0 Then Continue For

            If UCase(sName) = "NON_IPM_SUBTREE" Then Continue For
            If UCase(sName) = "DUMPSTER_ROOT" Then Continue For
            If UCase(sName) = "DELETED ITEMS" Then Continue For
            If UCase(sName) = "LOCAL FAILURES" Then Continue For

            If InStr(Folder, "\") > 0 Then

                DiagnosticsOutput(":::Outlook recursive - checking: " & UCase(root.Store.Name & "\" & sName) & "~" & Folder)

                If UCase(root.Store.Name & "\" & sName) = Folder Then
                    Exit For
                ElseIf UCase(oFolders(i).parent.name & "\" & sName) = Folder Then
                    Exit For
                End If
            Else
                DiagnosticsOutput(":::Outlook recursive - checking: " & UCase(sName) & "~" & Folder)

                If UCase(sName) = Folder Then
                    Exit For
                End If

            End If

            ' Search folders are not descended into.
            If oFolders(i).FolderKind = rdoFolderKind.fkSearch Then Continue For

            ' Example: for "CLIENTS" in Root, Inbox, Clients, the root level fails on "INBOX" and
            ' recurses into Inbox. There, "CLIENTS" matches and that level returns it, and the
            ' root level then stops and returns the same folder.
            oResult =
                    CType(RecursiveFind(oFolders(i), sRootName & "\" & sName, Folder), RDOFolder)

            If Not oResult Is Nothing Then
                If UCase(oResult.Name) = Folder Then
                    Exit For
                Else
                    Exit For
                End If
            End If
        Next

        ' The index stays within the count only when the loop stopped early. That happens on a
        ' direct match, which returns that child, or on a match deeper down, which returns the
        ' found folder. A full pass returns Nothing.
        If i <= oFolders.Count Then

            If oResult Is Nothing Then
                oRet = oFolders(i)
            Else
                oRet = oResult
            End If
        End If

        ReleaseObject(oFolders)
        Return oRet
    End Function

    ''' <summary>
    ''' Only trims surrounding spaces. Callers rely on an empty result to skip a phone number.
    ''' </summary>
    Private Function FixNumber(tel As String) As String

        On Error GoTo EH
        GoTo Start
EH:
        DealError(Err.Description & " @ devOutlook.FixNumber")
        Resume Next
Start:
        tel = Trim(tel)
        FixNumber = tel
    End Function

    ''' <summary>
    ''' Returns True when every comma-separated token in Txts occurs in Words right after a comma,
    ''' and False at the first one that does not. Control starts at NextToken and loops through
    ''' CheckToken by GoTo. Example: Words ",red,blue" with Txts "blue,red" gives True, and with
    ''' Txts "green" gives False. An empty Txts gives True.
    ''' </summary>
    Private Function WordsMatch(Words As String, Txts As String) As Boolean

        On Error GoTo EH
        GoTo NextToken
EH:
        DealError(Err.Description & "  @  devOutlook.WordsMatch")
        Resume Next
CheckToken:
        Dim sTxt As String

        sTxt = Left(Txts, InStr(Txts & ",", ",") - 1)

        ' Exiting leaves the function's default value of False. The test is a substring search, so
        ' a token "bl" also matches ",blue".
        If InStr(Words, "," & sTxt) = 0 Then Exit Function

        Txts = Mid(Txts, InStr(Txts & ",", ",") + 1)
NextToken:
        If Len(Txts) Then GoTo CheckToken

        Return True
    End Function

    '-> ICS Functions

    Public Function Delete(sType As String, sEntityId As String) As String
        Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED").OuterXml
    End Function

    Public Function GetActions(oEntity As String, sEntityType As String) As String
        Return New dbPacket("Actions").OuterXml
    End Function

    ''' <summary>
    ''' Saves the photo attachments of a contact to temporary files and returns the path of the last
    ''' one written. The ID may carry the "Photo:" prefix that GetContact writes, and any picture
    ''' name other than PHOTO or UPDATEDPHOTO returns "".
    ''' </summary>
    Public Function GetPicture(sPicture As String, sState As String) As String

        On Error GoTo EH
        GoTo Start
EH:
        DealError(Err.Description & "  @  devOutlook.GetPicture")
        Resume Next
Start:
        Dim sId As String
        Dim sFile As String
        Dim oPicture As RDOContactItem
        Dim oAttachments As RDOAttachments
        Dim oAttach As RDOAttachment
        Dim i As Integer

        Select Case UCase(sPicture)
            Case "PHOTO", "UPDATEDPHOTO"
                sId = sState
                If UCase(Left(sId, 6)) = "PHOTO:" Then sId = Mid(sId, 7)
                If Len(sId) = 0 Then Return ""

                If objLastContact Is Nothing Then
                    objLastContact = CType(Me.oMapiSess.GetMessageFromID(sId), RDOContactItem)
                Else
                    If objLastContact.EntryID <> sId Then
                        objLastContact = CType(Me.oMapiSess.GetMessageFromID(sId), RDOContactItem)
                    End If
                End If
                If objLastContact Is Nothing Then Return ""


                ' Errors stay suppressed from here to the end of the method, so attachments that
                ' fail are skipped.
                On Error Resume Next
                oAttachments = objLastContact.Attachments

                If oAttachments.Count = 0 Then
                    Return ""
                Else
                    For i = 1 To oAttachments.Count
                        oAttach = oAttachments.Item(i)

                        If UCase(oAttach.DisplayName) = "CONTACTPHOTO" Or
                                InStr(".jpg,.png,.bmp", Right("xxx" & oAttach.DisplayName, 4), CompareMethod.Text) Then

                            ' Each matching attachment gets a new GUID-named ".bmp" file in the
                            ' internet cache folder, whatever its real format.
                            sFile = System.Environment.GetFolderPath(Environment.SpecialFolder.InternetCache) & "\" & GetGuid(False) & ".bmp"
                            oAttach.SaveAsFile(sFile)
                            GetPicture = sFile
                        End If
                    Next
                End If
                ReleaseObject(oAttachments)
            Case Else
                Return ""
        End Select
    End Function

    Public Function Save(sType As String, sEntityId As String, xValues As String) As String
        Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED").OuterXml
    End Function

    ''' <summary>
    ''' Searches contacts with a coarse Restrict query followed by a precise TestContact check on
    ''' each item, returning at most MaxRows results, 100 by default. The query is built from the
    ''' first filter field present, in the order Telephone, Who, What, Email, and only when
    ''' m_UseFilter is on. For a folder backed by the global address list, the address list entries
    ''' are then tested against the same budget.
    ''' </summary>
    Public Function Search(sType As String, _Filter As String) As String


        On Error GoTo EH
        GoTo Start
EH:
        DealError(Err.Description & "  @  devOutlook.Search")
        Resume Next
Start:
        Dim oCurItem As Object
        Dim oItems As RDOItems
        Dim rd As dbPacket = New dbPacket("Packet")
        Dim rpt As dbPacket = rd.Item("Entities", True)
        Dim i As Integer = 1
        Dim rdF As dbPacket = UCDatabase.StringToPacket(_Filter)
        Dim iMax As Integer = rdF.Value("MaxRows", 100)
        Dim oFilter As RDOItems = Nothing
        Dim sSql As String
        Dim sW As String = rdF.Value("Telephone")
        Dim sD As String = rdF.Value("Email")
        Dim sMarkName As String
        Dim iPos As Integer
        Dim sRestrict As String
        Dim lngCount As Long
        Dim oContact As RDOContactItem
        Dim oEntry As RDOAddressEntry

        If Not Me.TestSession Then Return New dbResult("FAILURE", "NOSESSION", "Could not load session. Check settings and try again.").OuterXml

        If oFoldContacts Is Nothing Then Return New dbResult("FAILURE", "NOTAVAILABLE", "Could not load contacts folder").OuterXml
        oItems = oFoldContacts.Items

        If oItems Is Nothing Then Return New dbResult("FAILURE", "NOSESSION").OuterXml

        If Len(sW) > 0 And m_UseFilter Then

            sSql = _
                  "select * from Folder where (""http://schemas.microsoft.com/mapi/proptag/0x3a1a001f"" LIKE '%%' OR " &
                    """http://schemas.microsoft.com/mapi/proptag/0x3a08001f"" LIKE '%%' OR " &
                    """http://schemas.microsoft.com/mapi/proptag/0x3a1b001f"" LIKE '%%' OR " &
                    """http://schemas.microsoft.com/mapi/proptag/0x3a09001f"" LIKE '%%' OR " &
                    """http://schemas.microsoft.com/mapi/proptag/0x3a2f001f"" LIKE '%%' OR " &
                    """http://schemas.microsoft.com/mapi/proptag/0x3a1c001f"" LIKE '%%' OR " &
                    """http://schemas.microsoft.com/mapi/proptag/0x3a1e001f"" LIKE '%%' OR " &
                    """http://schemas.microsoft.com/mapi/proptag/0x3a02001f"" LIKE '%%' OR " &
                    """http://schemas.microsoft.com/mapi/proptag/0x3a21001f"" LIKE '%%' OR " &
                    """http://schemas.microsoft.com/mapi/proptag/0x3a1d001f"" LIKE '%%' OR " &
                    """http://schemas.microsoft.com/mapi/proptag/0x3a2e001f"" LIKE '%%' OR " &
                    """http://schemas.microsoft.com/mapi/proptag/0x3a1f001f"" LIKE '%%' OR " &
                    """http://schemas.microsoft.com/mapi/proptag/0x3a57001f"" LIKE '%%' OR " &
                    """http://schemas.microsoft.com/mapi/proptag/0x3a2c001f"" LIKE '%%' OR " &
                    """http://schemas.microsoft.com/mapi/proptag/0x3a2d001f"" LIKE '%%' OR " &
                    """http://schemas.microsoft.com/mapi/proptag/0x3a4b001f"" LIKE '%%')"

            ' The phone pattern keeps only the last two characters of the number, so the query
            ' only narrows the candidates. For example, "01234 567890" becomes LIKE '%90%', and
            ' TestContact then compares the full digits.
            sSql = Replace(sSql, "%%", "%" & Replace(Right(sW, 2), "'", "''") & "%")
            oFilter = oItems.Restrict(sSql)

            If oFilter Is Nothing Then oFilter = oItems

        ElseIf Len(rdF.Value("Who")) > 0 And m_UseFilter Then

            sSql = _
                  "select * from Folder where (""http://schemas.microsoft.com/mapi/proptag/0x3a1a001f"" LIKE '%%' OR " &
                    """FullName"" LIKE '%%' OR " &
                    """CompanyName"" LIKE '%%' OR " &
                    """http://schemas.microsoft.com/mapi/proptag/0x3a08001f"" LIKE '%%' OR " &
                    """http://schemas.microsoft.com/mapi/proptag/0x3a1b001f"" LIKE '%%' OR " &
                    """http://schemas.microsoft.com/mapi/proptag/0x3a09001f"" LIKE '%%' OR " &
                    """http://schemas.microsoft.com/mapi/proptag/0x3a2f001f"" LIKE '%%' OR " &
                    """http://schemas.microsoft.com/mapi/proptag/0x3a1c001f"" LIKE '%%' OR " &
                    """http://schemas.microsoft.com/mapi/proptag/0x3a1e001f"" LIKE '%%' OR " &
                    """http://schemas.microsoft.com/mapi/proptag/0x3a02001f"" LIKE '%%' OR " &
                    """http://schemas.microsoft.com/mapi/proptag/0x3a21001f"" LIKE '%%' OR " &
                    """http://schemas.microsoft.com/mapi/proptag/0x3a1d001f"" LIKE '%%' OR " &
                    """http://schemas.microsoft.com/mapi/proptag/0x3a2e001f"" LIKE '%%' OR " &
                    """http://schemas.microsoft.com/mapi/proptag/0x3a1f001f"" LIKE '%%' OR " &
                    """http://schemas.microsoft.com/mapi/proptag/0x3a57001f"" LIKE '%%' OR " &
                    """http://schemas.microsoft.com/mapi/proptag/0x3a2c001f"" LIKE '%%' OR " &
                    """http://schemas.microsoft.com/mapi/proptag/0x3a2d001f"" LIKE '%%' OR " &
                    """http://schemas.microsoft.com/mapi/proptag/0x3a4b001f"" LIKE '%%')"

            sW = rdF.Value("Who")

            ' The whole Who term, with its quotes doubled, goes between the % wildcards.
            sSql = Replace(sSql, "%%", "%" & Replace(sW, "'", "''") & "%")
            oFilter = oItems.Restrict(sSql)

        ElseIf Len(rdF.Value("What")) > 0 And m_UseFilter Then

            sSql = _
                      "select * from Folder where (""Body"" LIKE '%%')"

            sW = rdF.Value("What")
            sSql = Replace(sSql, "%%", "%" & Replace(sW, "'", "''") & "%")

            oFilter = oItems.Restrict(sSql)

        ElseIf Len(sD) > 0 And m_UseFilter Then

            sSql = _
                  "select * from Folder where (""Email1Address"" LIKE '%%')"

            ' Here "%%" is replaced by the bare address, so no % wildcards surround it in the
            ' pattern.
            sSql = Replace(sSql, "%%", Replace(sD & "", "'", "''"))

            oFilter = oItems.Restrict(sSql)

        End If


        ' With no usable filter, or with filtering turned off, every item in the folder is tested.
        If oFilter Is Nothing Then
            oFilter = oItems
        End If

        Dim oTimer As New Stopwatch
        oTimer.Start()

        While i <= oFilter.Count
            On Error Resume Next
            oCurItem = oFilter.Item(i)
            On Error GoTo EH
            ' The index moves on before any check, so items that fail to load are skipped. After
            ' the loop, i - 1 is the number of items examined, as the debug log reports.
            i += 1

            If oCurItem Is Nothing Then Continue While

            If TestContact(CType(oCurItem, RDOContactItem), rdF) Then
                rpt.Append(GetContact(CType(oCurItem, RDOContactItem)))
                iMax -= 1
            End If
            ReleaseObject(oCurItem)
            If iMax <= 0 Then Exit While
        End While

        If oFoldContacts.DefaultMessageClass = "IPM.Contact.GalContacts" Then
            ' The address list scan shares the budget left in iMax by the folder scan.
            For Each Entry As RDOAddressEntry In oMapiSess.AddressBook.GAL.AddressEntries

                If TestContact(Entry, rdF) Then
                    rpt.Append(GetContact(Entry))
                    iMax -= 1
                End If
                If iMax <= 0 Then Exit For
            Next
        End If

        oTimer.Stop()

        If OutlookSrv.bDebug Then Me.AppendLog("Search: (" & sW & "): " & i - 1 & " records = " & oTimer.ElapsedMilliseconds & "ms")
        If OutlookSrv.bDebug Then Me.AppendLog("Thread:" & Thread.CurrentThread.ManagedThreadId)

        ReleaseObject(oFilter)
        ReleaseObject(oItems)

        If rpt.Count = 0 Then Return New dbResult("FAILURE", "NOROWS").OuterXml

        Return New dbResult("SUCCESS", rd).OuterXml
    End Function

    ''' <summary>
    ''' Judges whether the device can send to an address from its text alone. No address book lookup
    ''' is made.
    ''' </summary>
    Public Function ValidateDestination(sDestination As String, bStyleOnly As Boolean) As Integer

        On Error GoTo EH
        GoTo Start
EH:
        DealError(Err.Description & "  @  devOutlook.ValidateDestination")
        Resume Next
Start:
        If IsFalse(m_Config.Value("SendEmail")) Then Return ValidationResult.Invalid
        If InStr(Trim(sDestination), " ") > 0 Then Return ValidationResult.Invalid
        ' Any address with "@" and no inner space is Likely (6). Everything else, and everything
        ' when SendEmail is false, is Invalid (0).
        If InStr(Trim(sDestination), "@") > 0 Then Return ValidationResult.Likely

        Return ValidationResult.Invalid
    End Function

    ''' <summary>
    ''' Creates an IPM.IM item in the messages folder, addresses it to Destination, resolves it and
    ''' sends it. The handler records errors in m_Error and resumes, so every step still runs, and
    ''' any error turns the result into FAILURE "UNDERLYING" with the last error text.
    ''' </summary>
    Public Function SendMessage(Destination As String, sPacket As String) As dbResult
        On Error GoTo EH
        GoTo Start
EH:
        m_Error = Err.Description
        Me.AppendLog("Error: " & m_Error)
        Resume Next
Start:
        Dim rd As dbPacket = UCDatabase.StringToPacket(sPacket)
        Dim oItems As RDOItems
        Dim oMsg As RDOMailClass
        Dim oRecs As RDORecipients
        Dim oRec As RDORecipient
        Dim sText As String = rd.Value("Text")
        Dim sSubject As String

        m_Error = ""

        If oFoldMessages Is Nothing Then Return New dbResult("FAILURE", "NOSESSION")

        oItems = oFoldMessages.Items
        ' Without a Subject field, the subject is "IM: " followed by the text.
        sSubject = rd.Value("Subject", "IM: " & sText)
        ' Long subjects are held to 80 characters. A 100-character subject becomes its first 77
        ' characters plus "...".
        If Len(sSubject) > 80 Then sSubject = Left(sSubject, 77) & "..."

        oMsg = oItems.Add("IPM.IM")

        oMsg.Subject = sSubject
        oMsg.Body = sText
        oRecs = oMsg.Recipients
        oRec = oRecs.Add(Destination)

        oRec.Resolve()

        oMsg.Send()

        ReleaseObject(oRec)
        ReleaseObject(oRecs)
        ReleaseObject(oMsg)
        ReleaseObject(oItems)

        If Len(m_Error) > 0 Then
            Return New dbResult("FAILURE", "UNDERLYING", m_Error)

        Else
            Return New dbResult("SUCCESS")
        End If
    End Function

    Public Function SetRead(sEntityType As String, sMessageId As String, bRead As Boolean) As dbResult
        Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
    End Function

    ''' <summary>
    ''' Returns True when every recognised filter field is found, case-insensitively, in the
    ''' matching contact fields. Each field is added as its own space-prefixed line. An unrecognised
    ''' field is skipped, so a filter with no recognised fields matches every contact.
    ''' </summary>
    Private Function TestContact(oContact As RDOContactItem, xFilter As dbPacket) As Boolean
        On Error GoTo EH
        GoTo Start
EH:
        DealError(Err.Description & "  @  devOutlook.TestContact")
        Resume Next
Start:
        Dim sFound As StringBuilder
        Dim sText As String
        Dim NumberingPlan As Boolean = False

        ' A CountryCallingCode longer than two characters stops short numbers from getting the
        ' leading space below.
        If Len(xFilter.Value("CountryCallingCode")) > 2 Then NumberingPlan = True

        For Each x As dbPacket In xFilter.SubPackets
            sFound = New StringBuilder
            sText = x.ToString

            Select Case UCase(x.Name)
                Case "COUNTRYCODE", "LANGUAGECODE", "MAXROWS"
                    Continue For

                ' For Who, the raw term is searched in the names and in the digit-only phone
                ' numbers.
                Case "WHO"
                    sFound.AppendLine(" " & Trim(oContact.FullName & ""))
                    sFound.AppendLine(" " & Trim(oContact.CompanyName & ""))

                    sFound.AppendLine(" " & DigitsOnly(oContact.PrimaryTelephoneNumber & ""))
                    sFound.AppendLine(" " & DigitsOnly(oContact.BusinessTelephoneNumber & ""))
                    sFound.AppendLine(" " & DigitsOnly(oContact.Business2TelephoneNumber & ""))
                    sFound.AppendLine(" " & DigitsOnly(oContact.HomeTelephoneNumber & ""))
                    sFound.AppendLine(" " & DigitsOnly(oContact.Home2TelephoneNumber & ""))
                    sFound.AppendLine(" " & DigitsOnly(oContact.MobileTelephoneNumber & ""))
                    sFound.AppendLine(" " & DigitsOnly(oContact.OtherTelephoneNumber & ""))

                Case "WHERE"
                    sFound.AppendLine(" " & Trim(oContact.BusinessAddressStreet & ""))
                    sFound.AppendLine(" " & Trim(oContact.BusinessAddressCity & ""))
                    sFound.AppendLine(" " & Trim(oContact.BusinessAddressState & ""))
                    sFound.AppendLine(" " & Trim(oContact.BusinessAddressPostalCode & ""))
                    sFound.AppendLine(" " & Trim(oContact.BusinessAddressCountry & ""))

                Case "WHAT"
                    sFound.AppendLine(" " & Trim(oContact.Body & ""))

                Case "EMAIL"
                    sFound.AppendLine(" " & oContact.Email1Address & "")
                    sFound.AppendLine(" " & oContact.Email2Address & "")
                    sFound.AppendLine(" " & oContact.Email3Address & "")

                Case "TELEPHONE"
                    sFound.AppendLine(" " & DigitsOnly(oContact.PrimaryTelephoneNumber & ""))
                    sFound.AppendLine(" " & DigitsOnly(oContact.BusinessTelephoneNumber & ""))
                    sFound.AppendLine(" " & DigitsOnly(oContact.Business2TelephoneNumber & ""))
                    sFound.AppendLine(" " & DigitsOnly(oContact.HomeTelephoneNumber & ""))
                    sFound.AppendLine(" " & DigitsOnly(oContact.Home2TelephoneNumber & ""))
                    sFound.AppendLine(" " & DigitsOnly(oContact.MobileTelephoneNumber & ""))
                    sFound.AppendLine(" " & DigitsOnly(oContact.OtherTelephoneNumber & ""))

                    ' Terms of seven or more digits drop their first two, so the rest can match
                    ' anywhere in a stored number. For example, "01 234 5678" becomes "2345678",
                    ' which is found in a stored "+44 1234 5678". Shorter terms get a leading
                    ' space, so "123" must start a stored number.
                    sText = DigitsOnly(sText)

                    If Len(sText) >= 7 Then
                        sText = Mid(sText, 3)
                    ElseIf NumberingPlan = False Then
                        sText = " " & sText
                    End If

                Case Else
                    Continue For
            End Select
            If InStr(sFound.ToString, sText, CompareMethod.Text) = 0 Then Return False

        Next

        Return True
    End Function

    ''' <summary>
    ''' Applies the same matching rules to a global address list entry, which has fewer fields. A
    ''' What term adds no text, so the found text stays empty and InStr returns 0. An Email term
    ''' falls to Case Else and is ignored.
    ''' </summary>
    Private Function TestContact(oContact As RDOAddressEntry, xFilter As dbPacket) As Boolean
        On Error GoTo EH
        GoTo Start
EH:
        DealError(Err.Description & "  @  devOutlook.TestContact")
        Resume Next
Start:
        Dim sFound As StringBuilder
        Dim sText As String
        Dim NumberingPlan As Boolean = False

        If Len(xFilter.Value("CountryCallingCode")) > 2 Then NumberingPlan = True

        For Each x As dbPacket In xFilter.SubPackets
            sFound = New StringBuilder
            sText = x.ToString

            Select Case UCase(x.Name)
                Case "COUNTRYCODE", "LANGUAGECODE", "MAXROWS"
                    Continue For

                Case "WHO"
                    sFound.AppendLine(" " & Trim(oContact.Name & ""))
                    sFound.AppendLine(" " & Trim(oContact.CompanyName & ""))

                    sFound.AppendLine(" " & DigitsOnly(oContact.BusinessTelephoneNumber & ""))
                    sFound.AppendLine(" " & DigitsOnly(oContact.MobileTelephoneNumber & ""))

                Case "WHERE"
                    sFound.AppendLine(" " & Trim(oContact.Address & ""))
                    sFound.AppendLine(" " & Trim(oContact.City & ""))
                    sFound.AppendLine(" " & Trim(oContact.StateOrProvince & ""))
                    sFound.AppendLine(" " & Trim(oContact.PostalCode & ""))

                Case "WHAT"

                Case "TELEPHONE"
                    sFound.AppendLine(" " & DigitsOnly(oContact.BusinessTelephoneNumber & ""))
                    sFound.AppendLine(" " & DigitsOnly(oContact.MobileTelephoneNumber & ""))

                    sText = DigitsOnly(sText)

                    If Len(sText) >= 7 Then
                        sText = Mid(sText, 3)
                    ElseIf NumberingPlan = False Then
                        sText = " " & sText
                    End If

                Case Else
                    Continue For
            End Select
            If InStr(sFound.ToString, sText, CompareMethod.Text) = 0 Then Return False

        Next

        Return True
    End Function


    ''' <summary>
    ''' Releases the COM wrapper and, because the parameter is ByRef, sets the caller's variable or
    ''' field to Nothing. A non-COM argument makes ReleaseComObject raise, the handler resumes, and
    ''' the variable is still cleared.
    ''' </summary>
    Public Sub ReleaseObject(ByRef oObject As Object)
        On Error GoTo EH
        GoTo Start
EH:
        DealError(Err.Description & "  @  devOutlook.ReleaseObject")
        Resume Next
Start:
        If oObject Is Nothing Then Return

        System.Runtime.InteropServices.Marshal.ReleaseComObject(oObject)
        oObject = Nothing
    End Sub

    ''' <summary>
    ''' Gate called by the query methods. It returns False until a load has completed. When the
    ''' session is gone or logged off, it reloads in place and returns True whatever that reload
    ''' achieves. Its handler records nothing and resumes.
    ''' </summary>
    Public Function TestSession() As Boolean
        On Error GoTo EH
        GoTo Start
EH:
        Dim i As Integer = Err.Number
        Resume Next
Start:
        If m_Ready = False Then Return False

        If oMapiSess Is Nothing OrElse oMapiSess.LoggedOn = False Then

            ' UnloadObjects, not Unload, so the instance stays counted and the host does not quit.
            UnloadObjects()

            Load_Async(Nothing)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Runs the full DoAction with Values set to Nothing.
    ''' </summary>
    Overloads Function DoAction(sAction As String, sContactId As String) As String
        Return DoAction(sAction, sContactId, Nothing)
    End Function
    '<-ICS Functions
    Public Function GetMessages(Filter As String, iMaxRows As Integer) As String
        ' Runs the paged GetMessages for page 1 and returns its XML.
        Return GetMessages(Filter, iMaxRows, 1).OuterXml
    End Function

    Public Function GetPicture(sPicture As String) As String
        ' Treats the single argument as the contact ID or "Photo:" marker and asks for the photo.
        Return GetPicture("Photo", sPicture)
    End Function

    Public Function GetThreads(Filter As String, iMaxRows As Integer) As String
        ' Runs the paged GetThreads for page 1 and returns its XML.
        Return GetThreads(Filter, iMaxRows, 1).OuterXml
    End Function

    ''' <summary>
    ''' Appends a "Row" packet stamped with the time to tenths of a second. The same text goes to
    ''' the main form's log when the form exists, and to diagnostics output in debug mode.
    ''' </summary>
    Private Sub AppendLog(sText As String)
        On Error GoTo EH
        GoTo Start
EH:
        DealError(Err.Description & "  @  Device.AppendLog")
        Resume Next
Start:
        Dim rdLogRow As dbPacket = New dbPacket("Row")
        rdLogRow.Value("Time") = Format(Now, "HH:mm:ss.f")
        rdLogRow.Value("Data") = sText


        If Not OutlookSrv.gfrmMain Is Nothing Then
            OutlookSrv.gfrmMain.LogAdd(sText)
        End If


        If OutlookSrv.bDebug Then
            DiagnosticsOutput(sText)
        End If

        m_Log.Append(rdLogRow)
    End Sub

    ''' <summary>
    ''' Returns True in every state. The actual load status comes from GetProperty("STATE") and
    ''' TestSession.
    ''' </summary>
    Public Function IsReady() As Boolean
        Return True
    End Function

    Public Delegate Sub Delegate_DisplayContact(sId As String)
    ''' <summary>
    ''' Used by DoAction to post itself to the main form's UI thread through BeginInvoke.
    ''' </summary>
    Public Delegate Function Delegate_DoAction(sAction As String, sContactId As String, Values As String) As Object
End Class
