''' <summary>
''' The program's start, its parent watch and its log window, seen on the X display that the
''' tests run under.
''' </summary>
Public Class ProgramTests

    Private Declare Function XOpenDisplay Lib "libX11.so.6" (ByVal sName As IntPtr) As IntPtr
    Private Declare Function XInternAtom Lib "libX11.so.6" (ByVal pDisplay As IntPtr, ByVal sName As String, ByVal bOnlyIfExists As Integer) As IntPtr
    Private Declare Function XSendEvent Lib "libX11.so.6" (ByVal pDisplay As IntPtr, ByVal pWindow As IntPtr, ByVal bPropagate As Integer, ByVal pMask As IntPtr, ByVal oEvent() As Long) As Integer
    Private Declare Function XCloseDisplay Lib "libX11.so.6" (ByVal pDisplay As IntPtr) As Integer

    Private Shared Function Run(ByVal sFile As String, ByVal sArgs As String) As String
        Dim oInfo As New ProcessStartInfo(sFile, sArgs) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using oProcess As Process = Process.Start(oInfo)
            Dim sOut As String = oProcess.StandardOutput.ReadToEnd
            oProcess.WaitForExit()
            Return sOut.Trim
        End Using
    End Function

    ''' <summary>
    ''' The visible log window's id, or "" when none is shown.
    ''' </summary>
    Private Shared Function LogWindow() As String
        ' Waits for the window to be mapped before searching; xdotool prints nothing when no
        ' visible window has exactly this name, so the result is then "".
        Threading.Thread.Sleep(1500)
        Return Run("xdotool", "search --onlyvisible --name ^OutlookSrv$")
    End Function

    ''' <summary>
    ''' How many dark pixels the window shows: the text of its log lines.
    ''' </summary>
    Private Shared Function DarkPixels(ByVal sWindow As String) As Integer
        Dim sFile As String = IO.Path.GetTempFileName
        ' xwd writes the window's image to the temporary file through a shell redirect, and Shell
        ' waits for it to finish.
        Shell("sh -c ""xwd -silent -id " & sWindow & " > " & sFile & """", AppWinStyle.Hide, True)
        Dim b As Byte() = IO.File.ReadAllBytes(sFile)
        IO.File.Delete(sFile)
        ' Reads the i-th 32-bit word of the xwd header as big-endian.
        Dim Header = Function(i As Integer) b(i * 4) * &H1000000 + b(i * 4 + 1) * &H10000 + b(i * 4 + 2) * &H100 + b(i * 4 + 3)
        Dim iCount As Integer = 0
        ' Skips the header, whose length is word 0, and the colour table of 12-byte entries
        ' counted by word 19, then steps four bytes per pixel.
        For i As Integer = Header(0) + Header(19) * 12 To b.Length - 4 Step 4
            ' CInt makes the sum Integer rather than Byte, so it cannot overflow; a white pixel
            ' sums to 765 and is not counted, while a pixel of 0,40,40,40 sums to 120 and is.
            If CInt(b(i)) + b(i + 1) + b(i + 2) + b(i + 3) < 300 Then iCount += 1
        Next
        Return iCount
    End Function

    <Fact>
    Public Sub DebugShowsTheLogWindowAtTheTopRightAndClientsReachBothClasses()
        Using srv As New Server("-debug")
            Dim sWindow As String = LogWindow()
            Assert.NotEqual("", sWindow)
            ' getdisplaygeometry prints "width height", so element 0 is the screen width.
            Dim aScreen As String() = Split(Run("xdotool", "getdisplaygeometry"))
            Dim sGeometry As String = Run("xdotool", "getwindowgeometry --shell " & sWindow)
            ' Takes the number after "NAME=" in xdotool's shell-style output.
            Dim Field = Function(s As String) CInt(Text.RegularExpressions.Regex.Match(sGeometry, s & "=(\d+)").Groups(1).Value)
            Assert.Equal(0, Field("Y"))
            ' The right edge may sit up to 16 pixels short of the screen edge; for example, a
            ' screen 1920 wide with X=1500 and WIDTH=410 leaves 10.
            Assert.InRange(CInt(aScreen(0)) - Field("X") - Field("WIDTH"), 0, 16)
            Assert.True(srv.Device.IsReady)
        End Using
    End Sub

    <Theory>
    <InlineData("", False)>
    <InlineData("-debuglog", True)>
    Public Sub NoSwitchAndLogKeepTheWindowHidden(ByVal sArgs As String, ByVal bDebugLog As Boolean)
        Using srv As New Server(sArgs)
            Assert.Equal("", LogWindow())
            Dim oDevice As DeviceSrv = srv.Device
            oDevice.Initialize("<Configuration><Profile>Outlook</Profile></Configuration>")
            oDevice.Load()
            ' Only -debuglog puts thread lines into the LOG property, and in neither case is a
            ' window shown.
            Assert.Equal(bDebugLog, CStr(oDevice.GetProperty("LOG")).Contains("<Data>Thread: "))
        End Using
    End Sub

    <Fact>
    Public Sub ServerEndsSoonAfterItsParentProcess()
        ' The sleep process ends after four seconds, so the server must outlive it at first and
        ' then end within ten seconds.
        Using oParent As Process = Process.Start("sleep", "4")
            Using srv As New Server("-process=" & oParent.Id)
                Assert.False(srv.Ended(0))
                Assert.True(srv.Ended(10))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub LogWindowShowsLinesClearsOnDoubleClickAndClosingItEndsTheServer()
        Using srv As New Server("-debug")
            Dim sWindow As String = LogWindow()
            Dim iStarted As Integer = DarkPixels(sWindow)
            ' Activating a DeviceSrv over IPC is the activity expected to add lines to the window.
            srv.Device()
            Assert.True(Eventually(Function() DarkPixels(sWindow) > iStarted), "logged")
            Run("xdotool", "mousemove --window " & sWindow & " 20 8 click --repeat 2 --delay 100 1")
            ' Cleared means darker than at start, when the window already held lines.
            Assert.True(Eventually(Function() DarkPixels(sWindow) < iStarted), "cleared")

            ' Closing as a window manager does: a WM_DELETE_WINDOW message.
            Dim pDisplay As IntPtr = XOpenDisplay(IntPtr.Zero)
            ' Slots follow the client-message event's fields as 64-bit longs: type, serial,
            ' send_event, display, window, message_type, format, then data.
            Dim oEvent(23) As Long
            oEvent(0) = 33
            oEvent(2) = 1
            oEvent(3) = pDisplay.ToInt64
            oEvent(4) = CLng(sWindow)
            oEvent(5) = XInternAtom(pDisplay, "WM_PROTOCOLS", 0).ToInt64
            oEvent(6) = 32
            oEvent(7) = XInternAtom(pDisplay, "WM_DELETE_WINDOW", 0).ToInt64
            ' With an empty mask and no propagation, X delivers the event to the client that
            ' created the window.
            XSendEvent(pDisplay, New IntPtr(CLng(sWindow)), 0, IntPtr.Zero, oEvent)
            ' Closing the display flushes the buffered request to the server.
            XCloseDisplay(pDisplay)
            Assert.True(srv.Ended)
        End Using
    End Sub

End Class
