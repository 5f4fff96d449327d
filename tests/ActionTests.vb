''' <summary>
''' Actions, destinations and instant messages. The stand-in's Display and Send lines on the
''' server's standard output show what Outlook would have shown or sent.
''' </summary>
Public Class ActionTests

    ''' <summary>
    ''' Builds the filter by plain concatenation, so sWho must hold no XML markup, and returns the
    ''' Id of the first row, so the term has to pick out the intended contact first.
    ''' </summary>
    Private Shared Function Id(ByVal oDevice As DeviceSrv, ByVal sWho As String) As String
        Return Values(oDevice.Search("CONTACT", "<Filter><Who>" & sWho & "</Who></Filter>"), "Id")(0)
    End Function

    ''' <summary>
    ''' Eventually polls until the server's output holds the line; the Assert.Contains after it
    ''' turns a wait that ran out into a failure that prints the output.
    ''' </summary>
    Private Shared Sub AssertShown(ByVal srv As Server, ByVal sLine As String)
        Eventually(Function() srv.Output.Contains(sLine))
        Assert.Contains(sLine, srv.Output)
    End Sub

    ''' <summary>
    ''' With -debug and AsynchPop=0 the call answers PENDING and the other two cases answer SUCCESS,
    ''' yet every case still shows the contact, so the display is awaited rather than read at once.
    ''' </summary>
    <Theory>
    <InlineData("", "0", "SUCCESS")>
    <InlineData("-debug", "0", "PENDING")>
    <InlineData("", "1", "SUCCESS")>
    Public Sub ShowContactShowsTheContact(ByVal sArgs As String, ByVal sAsynchPop As String, ByVal sStatus As String)
        Using srv As New Server(sArgs)
            Dim oDevice As DeviceSrv = Loaded(srv, "AsynchPop=" & sAsynchPop)
            Dim sResult As String = oDevice.DoAction("SHOW CONTACT", Id(oDevice, "Lowe"))
            Assert.Equal(sStatus, UCDatabase.StringToPacket(sResult).Value("Status"))
            ' The shown line is the message class, the full name, an empty To and each stored
            ' number joined by a comma and a space.
            AssertShown(srv, "Display: IPM.Contact | Ann Lowe | To:  | +44 1632 960123, 01632 960555, 07700 900123")
        End Using
    End Sub

    <Fact>
    Public Sub CreateMailMessageAndAppointmentAreAddressedToTheContact()
        Using srv As New Server
            Dim oDevice As DeviceSrv = Loaded(srv)
            Dim sId As String = Id(oDevice, "Lowe")
            oDevice.DoAction("CREATE MAIL MESSAGE", sId)
            AssertShown(srv, "Display: IPM.Note |  | To: ann.lowe@example.com")
            oDevice.DoAction("CREATE APPOINTMENT", sId)
            AssertShown(srv, "Display: IPM.Appointment |  | To: ann.lowe@example.com")
            ' An empty id gives the code MISSINGPARAMETER inside the returned packet.
            Assert.Equal("MISSINGPARAMETER", UCDatabase.StringToPacket(oDevice.DoAction("CREATE MAIL MESSAGE", "")).Value("Code"))
        End Using
    End Sub

    ''' <summary>
    ''' The town decides where the number lands: an ordinary town stores it as the business number,
    ''' while "Mobile (UK)" stores it as the mobile number, and in both cases the town is kept as
    ''' the business town.
    ''' </summary>
    <Theory>
    <InlineData("Leeds", "Business")>
    <InlineData("Mobile (UK)", "Mobile")>
    Public Sub CreateContactStoresTheNumberAndTown(ByVal sTown As String, ByVal sKind As String)
        Using srv As New Server
            Dim oDevice As DeviceSrv = Loaded(srv)
            Dim sResult As String = oDevice.DoAction("CREATE CONTACT", "", "<Values><DisplayTel>0113 496 0999</DisplayTel><StdTown>" & sTown & "</StdTown></Values>")
            Assert.Equal("SUCCESS", UCDatabase.StringToPacket(sResult).Value("Status"))
            AssertShown(srv, "Display: IPM.Contact |  | To:  | 0113 496 0999")
            ' The new contact is read back through a telephone search, taking the first Contact
            ' under Packet\Entities.
            Dim oContact As dbPacket = UCDatabase.StringToPacket(oDevice.Search("CONTACT", "<Filter><Telephone>0113 496 0999</Telephone></Filter>"))("Packet\Entities\Contact")
            Assert.Equal({"0113 496 0999", sTown}, {oContact.Value("Telephone\" & sKind), oContact.Value("Address\Business\Town")})
        End Using
    End Sub

    ''' <summary>
    ''' ValidateDestination needs Initialize but not Load; a well-formed address scores 6, one with
    ''' a space or without an @ scores 0, and SendEmail=0 drops even the good address to 0.
    ''' </summary>
    <Fact>
    Public Sub ValidateDestinationRatesAnAddressUnlessEmailIsOff()
        Using srv As New Server
            Dim oDevice As DeviceSrv = srv.Device
            oDevice.Initialize(Cfg())
            Assert.Equal({6, 0, 0}, {"sam@example.com", "sam carter@example.com", "sam"}.Select(Function(s) oDevice.ValidateDestination(s, False)).ToArray)
            oDevice.Initialize(Cfg("SendEmail=0"))
            Assert.Equal(0, oDevice.ValidateDestination("sam@example.com", False))
        End Using
    End Sub

    <Fact>
    Public Sub SendMessageSendsAnInstantMessage()
        Using srv As New Server
            Dim oDevice As DeviceSrv = srv.Device
            Dim sText As String = New String("t"c, 90)
            ' Before Initialize and Load there is no session, so the send reports NOSESSION.
            Assert.Equal("NOSESSION", oDevice.SendMessage("ben@example.com", "<Packet><Text>Hi</Text></Packet>").Code)
            oDevice.Initialize(Cfg())
            oDevice.Load()
            Assert.Equal("SUCCESS", oDevice.SendMessage("ben@example.com", "<Packet><Text>" & sText & "</Text></Packet>").Status)
            ' The subject is "IM: " plus the first 73 of the 90 characters and "...", 80
            ' characters in all, while the body keeps the whole text.
            Dim sSubject As String = "IM: " & New String("t"c, 73) & "..."
            AssertShown(srv, "Send: " & sSubject & " | To: ben@example.com")
            Dim sIM As String = oDevice.GetMessages("<Filter><Type>IM</Type></Filter>", 10)
            ' The sent message is listed last among the IMs, so Last picks it out.
            Assert.Equal({sSubject, sText}, {Values(sIM, "Subject").Last, Values(sIM, "Body").Last})
            ' A bare name that cannot be resolved fails with FAILURE, code UNDERLYING and a
            ' message quoting the name, even with a subject given.
            Dim oFailure As dbResult = oDevice.SendMessage("Ben", "<Packet><Text>Hi</Text><Subject>Hello</Subject></Packet>")
            Assert.Equal("FAILURE UNDERLYING Could not resolve the recipient ""Ben""", oFailure.Status & " " & oFailure.Code & " " & oFailure.Message)
        End Using
    End Sub

End Class
