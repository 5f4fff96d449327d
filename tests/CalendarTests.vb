''' <summary>
''' Appointments, tasks, threads and messages, on mailboxes whose dates are set relative to now.
''' </summary>
Public Class CalendarTests

    ''' <summary>
    ''' Now cut down to the whole minute, so 14:37:52 becomes 14:37:00, fixed once for the class so
    ''' every item and query shares one base and times compared through ToString match exactly.
    ''' </summary>
    Private Shared ReadOnly Minute As Date = Now.Date.AddMinutes(Math.Floor(Now.TimeOfDay.TotalMinutes))

    ''' <summary>
    ''' Start and end are minute offsets from Minute; sExtra is pasted in as raw attributes.
    ''' </summary>
    Private Shared Function Appointment(ByVal sSubject As String, ByVal iStart As Integer, ByVal iEnd As Integer, ByVal sExtra As String) As String
        Return "<Item Subject=""" & sSubject & """ Start=""" & Iso(Minute.AddMinutes(iStart)) & """ End=""" & Iso(Minute.AddMinutes(iEnd)) & """ " & sExtra & "/>"
    End Function

    ''' <summary>
    ''' ReceivedTime lies iAge whole days before Minute, so a larger age is an older message.
    ''' </summary>
    Private Shared Function Message(ByVal sClass As String, ByVal sSubject As String, ByVal sFrom As String, ByVal iAge As Integer, Optional ByVal sBody As String = "") As String
        Return "<Item MessageClass=""" & sClass & """ Subject=""" & sSubject & """ SenderEmailAddress=""" & sFrom & """ ReceivedTime=""" & Iso(Minute.AddDays(-iAge)) & """ Body=""" & sBody & """/>"
    End Function

    ''' <summary>
    ''' Past ends two hours before Minute, Now and Visit span it, the rest lie later, and Holiday
    ''' runs from midnight two days on to midnight three days on, its offsets worked out in minutes;
    ''' inbox messages are one to nine days old.
    ''' </summary>
    Private Shared ReadOnly Calendar As String = Mailbox(Folder("Contacts", "IPM.Contact", "") & Folder("Calendar", "IPM.Appointment",
        Appointment("Later", 180, 240, "BusyStatus=""olOutOfOffice""") &
        Appointment("Past", -180, -120, "") &
        Appointment("Now", -30, 30, "Location=""Room 1"" Body=""" & New String("b"c, 150) & """") &
        Appointment("Visit", -10, 10, "BusyStatus=""olWorkingElsewhere""") &
        Appointment("Private", 60, 120, "Location=""Clinic"" Body=""Check-up"" Sensitivity=""2""") &
        Appointment("Maybe", 120, 180, "BusyStatus=""olTentative""") &
        Appointment("Holiday", CInt((Minute.Date.AddDays(2) - Minute).TotalMinutes), CInt((Minute.Date.AddDays(3) - Minute).TotalMinutes), "AllDayEvent=""1"" BusyStatus=""olFree""")) &
        Folder("Tasks", "IPM.Task", "<Item Subject=""Soon"" Body=""Call back"" DueDate=""" & Iso(Minute.AddDays(1)) & """/>" &
               "<Item Subject=""Open"" StartDate=""" & Iso(Minute.AddDays(-2)) & """/><Item Subject=""Far"" DueDate=""" & Iso(Minute.AddDays(30)) & """/>") &
        Folder("Inbox", "IPM.Note",
        Message("IPM.Voice", "Voice message", "vm@example.com", 9) & Message("IPM.Note", "VM: 0123 456", "vm@example.com", 8) &
        Message("IPM.Note", "[VM] Message for Sam", "vm@example.com", 7) & Message("IPM.Note", "Missed Call from  Ann", "pbx@example.com", 6) &
        Message("IPM.Fax", "Order", "fax@example.com", 5) & Message("IPM.Note", "FAX: Invoice", "fax@example.com", 4) &
        Message("IPM.IM", "Hello", "ann@example.com", 3, New String("i"c, 1200)) & Message("IPM.Note", "IM: Lunch?", "ann@example.com", 2) &
        Message("IPM.Note", "Report", "ann@example.com", 1)))

    <Fact>
    Public Sub GetAppointmentsListsTheRangeSortedWithTheCurrentBusyProfile()
        Using srv As New Server(, Calendar)
            Dim oDevice As DeviceSrv = srv.Device
            Assert.Equal("NOTREADY", oDevice.GetAppointments(Minute, Minute, 10).Code)
            oDevice.Initialize(Cfg("Profile=Test"))
            oDevice.Load()
            ' From two hours back to four days on, Past, ending exactly at the range start, is
            ' left out and the rest come sorted by start, Now at -30 before Visit at -10.
            Dim oPacket As dbPacket = oDevice.GetAppointments(Minute.AddMinutes(-120), Minute.AddDays(4), 10).Packet
            Assert.Equal({"Now", "Visit", "Appointment", "Maybe", "Later", "Holiday"}, Values(oPacket.OuterXml, "Subject"))
            ' No status or tentative gives Busy, working elsewhere and out of office give Away,
            ' and free gives Available.
            Assert.Equal({"Busy", "Away", "Busy", "Busy", "Away", "Available"}, Values(oPacket.OuterXml, "BusyState"))
            Dim oNow As dbPacket = oPacket.Item("Entities").SubPackets(0)
            ' The 150-character body is cut to its first 100, and the duration of 60 is the
            ' minutes from -30 to +30.
            Assert.Equal(New String("b"c, 100), oNow.Value("Body"))
            Assert.Equal({"Room 1", "60", Minute.AddMinutes(30).ToString}, {oNow.Value("Location"), oNow.Value("Duration"), CDate(oNow.Value("DateEnd")).ToString})
            Dim oPrivate As dbPacket = oPacket.Item("Entities").SubPackets(2)
            ' The private appointment, with Sensitivity 2, is listed as Appointment with its
            ' location and body blanked.
            Assert.Equal({"", ""}, {oPrivate.Value("Location"), oPrivate.Value("Body")})
            Assert.Equal("1", oPacket.Item("Entities").SubPackets(5).Value("AllDay"))
            ' Now and Visit are both in progress; the packet's profile follows Visit, giving Away
            ' with its subject as the absence text.
            Assert.Equal({"Away", "Visit", "Visit"}, {oPacket.Value("Profile"), oPacket.Value("AbsenceText"), oPacket.Value("Subject")})

            ' The range ends at -15, before Visit starts, and MaxRows is 1, so only Now is listed;
            ' the absence text is subject, dash and location, and Until is its end.
            oPacket = oDevice.GetAppointments(Minute.AddMinutes(-120), Minute.AddMinutes(-15), 1).Packet
            Assert.Equal({"Now"}, Values(oPacket.OuterXml, "Subject"))
            Assert.Equal({"Busy", "Now - Room 1", oPacket.Item("Entities").SubPackets(0).Id, Minute.AddMinutes(30).ToString},
                         {oPacket.Value("Profile"), oPacket.Value("AbsenceText"), oPacket.Value("AppointmentId"), CDate(oPacket.Value("Until")).ToString})
            ' Neither listed appointment is in progress at Minute, so the profile is Available
            ' even though the private one overlaps the range start.
            oPacket = oDevice.GetAppointments(Minute.AddMinutes(90), Minute.AddDays(1), 2).Packet
            Assert.Equal({"Appointment", "Maybe"}, Values(oPacket.OuterXml, "Subject"))
            Assert.Equal("Available", oPacket.Value("Profile"))
        End Using
    End Sub

    <Fact>
    Public Sub GetTasksListsTheTasksDueByTheEnd()
        Using srv As New Server(, Calendar)
            ' Within seven days, Soon, due tomorrow, and Open, with no due date, are listed; Far,
            ' due in 30 days, is not.
            Dim oPacket As dbPacket = Loaded(srv, "Profile=Test").GetTasks(Minute, Minute.AddDays(7), 10).Packet
            Assert.Equal({"Soon", "Open"}, Values(oPacket.OuterXml, "Name"))
            Dim oTask As dbPacket = oPacket.Item("Entities").SubPackets(1)
            ' A task without a due date is dated by its start date, and its title ends with a
            ' colon, two spaces and the subject.
            Assert.Equal(Minute.AddDays(-2), CDate(oTask.Value("Date")))
            Assert.Equal({"Open", "TU"}, {oTask.Value("Subject"), oTask.Value("ClassType")})
            Assert.EndsWith(":  Soon", oPacket.Item("Entities").SubPackets(0).Value("Title"))
        End Using
    End Sub

    <Fact>
    Public Sub GetThreadsListsTheVoiceFaxOrInstantMessages()
        Using srv As New Server(, Calendar)
            Dim oDevice As DeviceSrv = Loaded(srv, "Profile=Test")
            ' Voice covers the voice class and note subjects starting with VM:, [VM] or Missed
            ' Call from, oldest first; the doubled space of the missed-call subject is single in
            ' the title.
            Dim sVoice As String = oDevice.GetThreads("<Filter><Type>VOICE</Type></Filter>", 10, 1).OuterXml
            Assert.Equal({"Voice message", "VM: 0123 456", "[VM] Message for Sam", "Missed Call from Ann"}, Values(sVoice, "Title"))
            ' Passing 1 as the third argument gives the same XML as leaving it out.
            Assert.Equal(sVoice, oDevice.GetThreads("<Filter><Type>VOICE</Type></Filter>", 10))
            Assert.Equal({"Order", "FAX: Invoice"}, Values(oDevice.GetThreads("<Filter><Type>FAX</Type></Filter>", 10), "Subject"))
            Dim sIM As String = oDevice.GetThreads("<Filter><Type>IM</Type></Filter>", 10)
            Assert.Equal({"Hello", "IM: Lunch?"}, Values(sIM, "Subject"))
            ' The 1200-character body is cut to 1000 characters followed by "...", and ShortName
            ' carries the sender address.
            Assert.Equal(New String("i"c, 1000) & "...", Values(sIM, "Body")(0))
            Assert.Equal("ann@example.com", Values(sIM, "CreateUser\ShortName")(0))
            ' Threads of type TEXT are answered COMMANDNOTSUPPORTED.
            Assert.Equal("COMMANDNOTSUPPORTED", oDevice.GetThreads("<Filter><Type>TEXT</Type></Filter>", 10, 1).Code)
        End Using
    End Sub

    <Fact>
    Public Sub GetMessagesListsATypeOrASenderNewestFirstOrOneMessage()
        Using srv As New Server(, Calendar)
            Dim oDevice As DeviceSrv = Loaded(srv, "Profile=Test")
            ' TEXT takes all nine inbox items, whatever their class.
            Assert.Equal(9, Values(oDevice.GetMessages("<Filter><Type>TEXT</Type></Filter>", 10), "Id").Length)
            Assert.Equal({"Hello", "IM: Lunch?"}, Values(oDevice.GetMessages("<Filter><Type>IM</Type></Filter>", 10), "Subject"))
            ' The sender filter matches regardless of case and lists newest first, unlike the IM
            ' type, which lists oldest first.
            Dim sFrom As String = oDevice.GetMessages("<Filter><Type>TEXT</Type><From>ANN@example.com</From></Filter>", 10)
            Assert.Equal({"Report", "IM: Lunch?", "Hello"}, Values(sFrom, "Subject"))
            Dim sId As String = Values(sFrom, "Id")(1)
            ' ONE with a ThreadMessageId returns just that message, and ONE without the id gives
            ' COMMANDNOTSUPPORTED.
            Assert.Equal({"IM: Lunch?"}, Values(oDevice.GetMessages("<Filter><Type>ONE</Type><ThreadMessageId>" & sId & "</ThreadMessageId></Filter>", 10), "Subject"))
            Assert.Equal("COMMANDNOTSUPPORTED", oDevice.GetMessages("<Filter><Type>ONE</Type></Filter>", 10, 1).Code)
        End Using
    End Sub

End Class
