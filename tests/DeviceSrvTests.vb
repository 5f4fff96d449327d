''' <summary>
''' DeviceSrv's configuration, loading, contact cache, search, contact data and pictures, over
''' IPC.
''' </summary>
Public Class DeviceSrvTests

    ''' <summary>
    ''' The per-user registry key whose DefaultProfile value names the default profile.
    ''' </summary>
    Private Const ProfilesKey As String = "Software\Microsoft\Windows NT\CurrentVersion\Windows Messaging Subsystem\Profiles"

    Private Shared Function Search(ByVal oDevice As DeviceSrv, ByVal sFilter As String) As String()
        Return Values(oDevice.Search("CONTACT", "<Filter>" & sFilter & "</Filter>"), "ContactName")
    End Function

    <Fact>
    Public Sub InitializeTakesTheDefaultProfileAndKeepsAnUnchangedConfiguration()
        ' The default profile is pointed at Work for the test, and the key tree is removed in
        ' Finally even after a failure.
        Using oKey As RegistryKey = Registry.CurrentUser.CreateSubKey(ProfilesKey)
            oKey.SetValue("DefaultProfile", "Work")
        End Using
        Try
            Using srv As New Server
                ' An empty profile and "(Default)" both resolve to Work, whose single contact
                ' matching "a" is expected.
                For Each sProfile As String In {"", "(Default)"}
                    Dim oDevice As DeviceSrv = Loaded(srv, "Profile=" & sProfile)
                    Assert.Equal({"Hal Irwin"}, Search(oDevice, "<Who>a</Who>"))
                    ' Initializing again with the same configuration and loading succeeds while
                    ' the log still holds exactly one Logon entry, so an unchanged configuration
                    ' keeps its session.
                    Assert.Equal("SUCCESS", oDevice.Initialize(Cfg("Profile=" & sProfile)).Status)
                    Assert.Equal("SUCCESS", oDevice.Load.Status)
                    Assert.Single(UCDatabase.StringToPacket(CStr(oDevice.GetProperty("LOG"))).SubPackets, Function(o) o.Value("Data").StartsWith("Logon:"))
                Next
            End Using
        Finally
            Registry.CurrentUser.DeleteSubKeyTree(ProfilesKey, False)
        End Try
        ' Mono keeps a registry key that a process has read, so a new server sees it gone.
        Using srv As New Server
            Dim oResult As dbResult = srv.Device.Initialize(Cfg("Profile=(Default)"))
            ' With no default profile recorded, "(Default)" already fails at Initialize with
            ' FAILURE NOTAVAILABLE.
            Assert.Equal("FAILURE NOTAVAILABLE", oResult.Status & " " & oResult.Code)
        End Using
    End Sub

    <Fact>
    Public Sub LoadLogsAndReportsItsState()
        Using srv As New Server
            Dim oDevice As DeviceSrv = srv.Device
            ' STATE goes from MISSING before Initialize to LOADED after a successful Load.
            Assert.Equal("MISSING", oDevice.GetProperty("STATE"))
            oDevice.Initialize(Cfg())
            Assert.Equal("SUCCESS", oDevice.Load.Status)
            Assert.Equal("LOADED", oDevice.GetProperty("STATE"))
            Dim oLog As dbPacket = UCDatabase.StringToPacket(CStr(oDevice.GetProperty("LOG")))
            ' Each log entry has Data and a Time that parses as a date, and Ready marks the
            ' finished load.
            Assert.Contains(oLog.SubPackets, Function(o) o.Value("Data") = "Ready" AndAlso IsDate(o.Value("Time")))
        End Using
    End Sub

    <Fact>
    Public Sub LoadFailsForAProfileThatDoesNotExist()
        Using srv As New Server
            Dim oDevice As DeviceSrv = srv.Device
            oDevice.Initialize(Cfg("Profile=Nobody"))
            Dim oResult As dbResult = oDevice.Load
            ' An unknown profile makes Load fail with NOTAVAILABLE and a fixed message, leaving
            ' STATE at ERROR.
            Assert.Equal("FAILURE NOTAVAILABLE Could not load contacts folder", oResult.Status & " " & oResult.Code & " " & oResult.Message)
            Assert.Equal("ERROR", oDevice.GetProperty("STATE"))
        End Using
    End Sub

    <Fact>
    Public Sub LoadWithoutBlockingAnswersPendingThenLoads()
        Using srv As New Server
            Dim oDevice As DeviceSrv = srv.Device
            ' With Blocking=0, Load answers PENDING with the PendingId LoadOutlook and goes on in
            ' the background, so STATE has to be polled.
            oDevice.Initialize(Cfg("Blocking=0"))
            Dim oResult As dbResult = oDevice.Load
            Assert.Equal("PENDING", oResult.Status)
            Assert.Equal("LoadOutlook", oResult.Packet.Value("PendingId"))
            Assert.True(Eventually(Function() oDevice.GetProperty("STATE") = "LOADED"))
            ' A folder that does not exist shows up later as STATE ERROR.
            oDevice.Initialize(Cfg("Blocking=0", "ContactsFolder=Nowhere"))
            oDevice.Load()
            Assert.True(Eventually(Function() oDevice.GetProperty("STATE") = "ERROR"))
        End Using
    End Sub

    <Fact>
    Public Sub LoadFindsTheFoldersThatTheConfigurationNames()
        Using srv As New Server
            Dim oDevice As DeviceSrv = srv.Device
            ' The contact expected, then the settings.
            For Each aCase As String() In {
                    ({"Dev", "ContactsFolder=Work"}), ({"Eve", "ContactsFolder=Archive\Contacts"}), ({"Dev", "ContactsFolder=Contacts\Work"}),
                    ({"Eve", "Store=Archive", "ContactsFolder=Contacts"}), ({"Ann", "ContactsFolder=(Default)", "AppointmentsFolder=(NONE)"})}
                ' A bare folder name, a path through another store, a path within the store, a
                ' separate Store setting and (Default) are all accepted, each case naming the
                ' start of the expected first result.
                oDevice.Initialize(Cfg(aCase.Skip(1).ToArray))
                Assert.Equal("SUCCESS", oDevice.Load.Status)
                Assert.StartsWith(aCase(0), Search(oDevice, "<Who>e</Who>")(0))
            Next
            ' The last case set AppointmentsFolder=(NONE), so appointments answer NOTAVAILABLE.
            Assert.Equal("NOTAVAILABLE", oDevice.GetAppointments(Now, Now, 10).Code)
        End Using
    End Sub

    ''' <summary>
    ''' Contacts holds one contact with a business number, a distribution list and one contact
    ''' without numbers; the GAL folder's class marks it as an address book, whose single entry is
    ''' given separately.
    ''' </summary>
    Private Shared ReadOnly CacheMailbox As String = Mailbox(
        Folder("Contacts", "IPM.Contact", "<Item FullName=""Ivy Jones"" BusinessTelephoneNumber=""0113 496 0001""/><Item MessageClass=""IPM.DistList""/><Item FullName=""Jon Kerr""/>") &
        Folder("GAL", "IPM.Contact.GalContacts", "", False), "<Entry Name=""Kim Lee"" EntryID=""K1"" SMTPAddress=""kim@example.com"" BusinessTelephoneNumber=""0113 496 0002""/>")

    <Fact>
    Public Sub TheCacheGivesOneContactACallUntilTheEnd()
        Using srv As New Server(, CacheMailbox)
            Dim oDevice As DeviceSrv = srv.Device
            oDevice.Initialize(Cfg("Profile=Test"))
            ' CacheStart loads by itself, so STATE is LOADED without a Load call.
            Assert.Equal("SUCCESS", oDevice.CacheStart("CONTACT").Status)
            Assert.Equal("LOADED", oDevice.GetProperty("STATE"))
            ' The first CacheRecord answers SUCCESS with no packet, and records then come one per
            ' call.
            Dim oOpen As dbResult = oDevice.CacheRecord
            Assert.Equal("SUCCESS", oOpen.Status)
            Assert.Null(oOpen.Packet)
            Dim oFirst As dbPacket = oDevice.CacheRecord.Packet
            Assert.Equal("Ivy Jones", oFirst.Value("ContactName"))
            Assert.Equal("0113 496 0001", oFirst.Value("Telephone\Business"))
            ' The distribution list is answered IGNORE, and the last contact carries Eof=1.
            Assert.Equal("IGNORE", oDevice.CacheRecord.Status)
            Assert.Equal("Jon Kerr", oDevice.CacheRecord.Packet.Value("ContactName"))
            Assert.Equal("1", oDevice.CacheRecord.Packet.Value("Eof"))

            oDevice.CacheStart("CONTACT")
            oDevice.CacheRecord()
            ' CacheStop after a restart and a single record still reports Eof=1.
            Assert.Equal("1", oDevice.CacheStop.Packet.Value("Eof"))
        End Using
    End Sub

    <Fact>
    Public Sub AnAddressBookFolderCachesAndSearchesTheAddressBook()
        Using srv As New Server(, CacheMailbox)
            Dim oDevice As DeviceSrv = Loaded(srv, "Profile=Test", "ContactsFolder=GAL")
            oDevice.CacheStart("CONTACT")
            ' From the address book the first call already gives the entry, whose Id is GAL: plus
            ' its EntryID and whose Email is its SMTP address.
            Dim oEntry As dbPacket = oDevice.CacheRecord.Packet
            Assert.Equal("GAL:K1", oEntry.Id)
            Assert.Equal("kim@example.com", oEntry.Value("Email"))
            Assert.Equal("1", oDevice.CacheRecord.Packet.Value("Eof"))
            ' Searching by telephone works on the address book too.
            Assert.Equal({"Kim Lee"}, Search(oDevice, "<Telephone>0113 496 0002</Telephone>"))
        End Using
    End Sub

    <Theory>
    <InlineData("1")>
    <InlineData("0")>
    Public Sub SearchMatchesEveryGivenFieldWithOrWithoutTheFilter(ByVal sUseFilter As String)
        Using srv As New Server
            ' Every expectation holds alike with UseFilter at 1 and at 0.
            Dim oDevice As DeviceSrv = Loaded(srv, "UseFilter=" & sUseFilter)
            Assert.Equal({"Ann Lowe"}, Search(oDevice, "<Telephone>01632 960555</Telephone>"))
            Assert.Equal({"Ben Ortiz"}, Search(oDevice, "<Telephone>99 7946 0321</Telephone>"))
            ' A telephone filter matches part of a number, here digits shared by two contacts.
            Assert.Equal({"Ann Lowe", "Cara O'Neil"}, Search(oDevice, "<Telephone>016</Telephone>"))
            ' Who matches names regardless of case and, as the next line shows, numbers too.
            Assert.Equal({"Cara O'Neil"}, Search(oDevice, "<Who>o'neil</Who>"))
            Assert.Equal({"Ben Ortiz"}, Search(oDevice, "<Who>7946</Who>"))
            Assert.Equal({"Ben Ortiz"}, Search(oDevice, "<What>shipping</What>"))
            Assert.Equal({"Cara O'Neil"}, Search(oDevice, "<Where>York</Where>"))
            Assert.Equal({"Cara O'Neil"}, Search(oDevice, "<Email>CARA@example.org</Email>"))
            ' With several fields given, a contact must match each of them.
            Assert.Equal({"Ann Lowe"}, Search(oDevice, "<Who>o</Who><Where>Leeds</Where>"))
        End Using
    End Sub

    <Fact>
    Public Sub SearchStopsAtMaxRowsAndReportsNoRowsOrNoSession()
        Using srv As New Server
            Dim oDevice As DeviceSrv = srv.Device
            ' Before Initialize and Load the search answers NOSESSION inside the returned packet.
            Assert.Equal("NOSESSION", UCDatabase.StringToPacket(oDevice.Search("CONTACT", "<Filter><Who>o</Who></Filter>")).Value("Code"))
            oDevice.Initialize(Cfg())
            oDevice.Load()
            ' MaxRows in the filter caps the rows at 2, and no match gives NOROWS.
            Assert.Equal(2, Search(oDevice, "<Who>o</Who><MaxRows>2</MaxRows>").Length)
            Assert.Equal("NOROWS", UCDatabase.StringToPacket(oDevice.Search("CONTACT", "<Filter><Who>zzz</Who></Filter>")).Value("Code"))
        End Using
    End Sub

    <Fact>
    Public Sub GetContactDataGivesOneContact()
        Using srv As New Server
            Dim oDevice As DeviceSrv = Loaded(srv)
            Dim sId As String = Values(oDevice.Search("CONTACT", "<Filter><Who>Ortiz</Who></Filter>"), "Id")(0)
            Dim oResult As dbResult = oDevice.GetContactData("CONTACT", sId)
            Assert.Equal("SUCCESS", oResult.Status)
            Assert.Equal("ben.ortiz@example.com", oResult.Packet.Value("Contact\Email"))
            ' An unknown id gives NODATA, and the type TASK gives COMMANDNOTSUPPORTED.
            Assert.Equal("NODATA", oDevice.GetContactData("CONTACT", "0000").Code)
            Assert.Equal("COMMANDNOTSUPPORTED", oDevice.GetContactData("TASK", sId).Code)
        End Using
    End Sub

    <Fact>
    Public Sub GetPictureSavesTheContactsPhoto()
        Using srv As New Server
            Dim oDevice As DeviceSrv = Loaded(srv)
            ' The search row's Photo value is the reference that GetPicture takes, with or without
            ' the Photo type.
            Dim sPhoto As String = Values(oDevice.Search("CONTACT", "<Filter><Who>Lowe</Who></Filter>"), "Photo")(0)
            For Each sFile As String In {oDevice.GetPicture("Photo", sPhoto), oDevice.GetPicture(sPhoto)}
                ' Each call writes the picture to a file and returns its path; the bytes are
                ' compared as Base64 and the file is deleted afterwards.
                Assert.Equal("iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAIAAACQd1PeAAAADElEQVR4nGMwTpsJAAICATNWh+JUAAAAAElFTkSuQmCC", Convert.ToBase64String(IO.File.ReadAllBytes(sFile)))
                IO.File.Delete(sFile)
            Next
            Dim sOther As String = Values(oDevice.Search("CONTACT", "<Filter><Who>Ortiz</Who></Filter>"), "Id")(0)
            ' A Photo: reference to a contact with no picture gives an empty path.
            Assert.Equal("", oDevice.GetPicture("Photo", "Photo:" & sOther))
        End Using
    End Sub

    <Fact>
    Public Sub UnloadEndsTheServerWithTheLastDevice()
        Using srv As New Server
            Dim oFirst As DeviceSrv = Loaded(srv)
            Dim oSecond As DeviceSrv = Loaded(srv)
            ' Unloading one of two devices succeeds and leaves the server running, and unloading
            ' the last one ends it.
            Assert.Equal("SUCCESS", oFirst.Unload.Status)
            Assert.False(srv.Ended(1))
            Try
                oSecond.Unload()
            Catch ex As Exception
                ' The server ends within the call.
            End Try
            Assert.True(srv.Ended)
        End Using
    End Sub

    <Fact>
    Public Sub TestSessionTurnsTrueWithALoadAndIsReadyIsAlwaysTrue()
        Using srv As New Server("", Mailbox(Folder("Contacts", "IPM.Contact", "")))
            Dim oDevice As DeviceSrv = srv.Device
            ' IsReady is true even before Initialize, while TestSession stays false until a Load.
            Assert.True(oDevice.IsReady)
            Assert.False(oDevice.TestSession)
            oDevice.Initialize(Cfg("Profile=Test"))
            oDevice.Load()
            Assert.True(oDevice.TestSession)
            Assert.True(srv.Config.IsReady)
            ' The stand-in's session drops with its mailbox file; the device reloads and the server goes on.
            IO.File.Delete(srv.Process.StartInfo.EnvironmentVariables("OUTLOOKMODEL_MAILBOX"))
            Assert.True(oDevice.TestSession)
            Assert.False(srv.Ended(1))
        End Using
    End Sub

    <Fact>
    Public Sub TheFixedCallsGiveTheirFixedAnswers()
        Using srv As New Server
            Dim oDevice As DeviceSrv = Loaded(srv)
            ' Delete, Save and SetRead each answer COMMANDNOTSUPPORTED, GetActions gives an empty
            ' Actions element and CheckRunning gives False.
            For Each sXml As String In {oDevice.Delete("CONTACT", "1"), oDevice.Save("CONTACT", "1", "<Contact/>"), oDevice.SetRead("IM", "1", True).OuterXml}
                Assert.Equal("COMMANDNOTSUPPORTED", UCDatabase.StringToPacket(sXml).Value("Code"))
            Next
            Assert.Equal("<Actions />", oDevice.GetActions("<Contact/>", "CONTACT"))
            Assert.False(oDevice.CheckRunning(True))
        End Using
    End Sub

End Class
