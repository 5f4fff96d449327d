' Runs the remoting server process. Main reads the command line to choose a hidden or visible log
' window, optionally watches a parent process, opens an IPC channel exposing DeviceSrv and
' DeviceConfig, and then runs a message loop with no main form. The process ends through Quit,
' which is called when the parent exits or the log window closes.
Imports System.Collections
Imports System.Reflection
Imports System.Runtime.Serialization.Formatters
Imports System.Security.Principal
Imports System.Runtime.Remoting
Imports System.Threading
Imports devCommon
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Ipc
Imports System.Drawing

Module OutlookSrv

    Enum ValidationResult
        Invalid = 0
        Unlikely = 2
        Possible = 4
        Likely = 6
        VeryLikely = 8
        Definite = 10
    End Enum
    ''' <summary>
    ''' Registry access flags that select the 64-bit or 32-bit registry view.
    ''' </summary>
    Enum RegWow64Options
        None = 0
        KEY_WOW64_64KEY = &H100
        KEY_WOW64_32KEY = &H200
    End Enum

    Friend gfrmMain As frmMain
    Private gSrvChannel As IpcServerChannel
    Private mQuit As New ManualResetEvent(False)
    Private gParentId As Integer = 0

    Public bDebug As Boolean

    <STAThread()> _
    Sub Main()

        On Error GoTo EH

        gfrmMain = New frmMain()
        ' -debuglog needs its own test because it does not contain -log, and this branch must come
        ' before the -debug test, which it would also match. Both log modes keep the window
        ' off-screen at 1 by 1 pixel.
        If InStr(Command(), "-log", CompareMethod.Text) > 0 Or InStr(Command(), "-debuglog", CompareMethod.Text) > 0 Then
            gfrmMain.Location = New Point(-60000, -60000)
            gfrmMain.Size = New Size(1, 1)
            bDebug = True
        ElseIf InStr(Command(), "-debug", CompareMethod.Text) > 0 Then
            gfrmMain.Location = New Point(Screen.PrimaryScreen.WorkingArea.Right - gfrmMain.Width, 0)
            gfrmMain.Show()
            bDebug = True
        Else
            gfrmMain.Location = New Point(-60000, -60000)
            gfrmMain.Size = New Size(1, 1)
        End If

        ' Appending -process= guarantees a match. With no such switch, Mid starts past the end and
        ' returns an empty string, and Val gives 0. With -debug -process=1234, the text after the
        ' switch is 1234.
        Dim sPID As String = Mid(Command(), InStr(Command() & "-process=", "-process=", CompareMethod.Text) + 9)
        gParentId = CInt(Val(sPID))

        If gParentId > 0 Then
            ThreadPool.QueueUserWorkItem(AddressOf CheckParent)
        End If

        Init()
        Application.Run()

        Exit Sub
EH:
        DealError(Err.Description & " @ devOutlookSrv.Main")
        Resume Next
    End Sub
    Sub CheckParent(ByVal state As Object)

        On Error GoTo EH

        ' Polls every 2.5 seconds. GetProcessById throws once the parent is gone, which leaves
        ' myParent Nothing. It is reset each pass. Mono can still hand back the process of an
        ' earlier pass, which then reports HasExited.
        While gParentId > 0
            Thread.Sleep(2500)
            On Error Resume Next
            Dim myParent As Process = Nothing
            myParent = Process.GetProcessById(gParentId)
            On Error GoTo EH
            If myParent Is Nothing OrElse myParent.HasExited Then Exit While
        End While

        Quit()
        Exit Sub
EH:
        DealError(Err.Description & " @ devOutlookSrv.CheckParent")
        Resume Next

    End Sub
    Friend Sub Init()

        On Error GoTo EH

        gfrmMain.LogAdd("Initializing: OutlookSrv-" & Process.GetCurrentProcess().SessionId)

        Dim channelProps As New Hashtable()
        ' The port name includes the Windows session id, so each session gets its own server.
        ' authorizedGroup limits connections to the account running this process.
        channelProps("portName") = "OutlookSrv-" & Process.GetCurrentProcess().SessionId
        channelProps("authorizedGroup") = WindowsIdentity.GetCurrent().Name
        channelProps("exclusiveAddressUse") = True

        Dim serverProvider As New BinaryServerFormatterSinkProvider()
        serverProvider.TypeFilterLevel = TypeFilterLevel.Low

        gSrvChannel = New IpcServerChannel(channelProps, serverProvider)
        ChannelServices.RegisterChannel(gSrvChannel, False)

        ' These are client-activated types, so each object a client creates is a separate instance
        ' in this process.
        RemotingConfiguration.RegisterActivatedServiceType(GetType(DeviceSrv))
        RemotingConfiguration.RegisterActivatedServiceType(GetType(DeviceConfig))

        gfrmMain.LogAdd("Initialized: " & gSrvChannel.GetChannelUri())
        Exit Sub
EH:
        DealError(Err.Description & " @ devOutlookSrv.Init")
        Resume Next
    End Sub
    Friend Sub Quit()

        On Error GoTo EH

        ChannelServices.UnregisterChannel(gSrvChannel)
        gfrmMain.LogAdd("Quit")
        mQuit.Set()
        ' Killing the process ends the message loop started by Application.Run, along with the
        ' parent-watching thread.
        Process.GetCurrentProcess.Kill()
        End
        Exit Sub
EH:
        DealError(Err.Description & " @ devOutlookSrv.Quit")
        Resume Next
    End Sub
    Friend Function QT(ByVal sText As String, Optional ByVal bAccelerator As Boolean = False, Optional ByVal sP1 As String = "", Optional ByVal sP2 As String = "") As String


        ' Only <1> is substituted; for example, "Could not connect to <1>" with sP1 set to
        ' Outlook.
        Return Replace(sText, "<1>", sP1)

    End Function


End Module
