<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The built server in its own mono process, reached over IPC as a client reaches it. Only one
''' server can hold the port, so the tests run one at a time.
''' </summary>
Public Class Server
    Implements IDisposable

    Public Const Url As String = "ipc://OutlookSrv-0"
    Public ReadOnly Process As Process
    Private ReadOnly m_Output As New Text.StringBuilder

    Shared Sub New()
        ChannelServices.RegisterChannel(New IpcClientChannel, False)
    End Sub

    ''' <summary>
    ''' Starts the server with these switches, on this mailbox text (the sample mailbox when
    ''' Nothing), and waits until it answers.
    ''' </summary>
    Public Sub New(Optional ByVal sArgs As String = "", Optional ByVal sMailbox As String = Nothing)
        Dim oInfo As New ProcessStartInfo("mono", """" & IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "devOutlookSrv.exe") & """ " & sArgs)
        oInfo.UseShellExecute = False
        oInfo.RedirectStandardOutput = True
        oInfo.RedirectStandardError = True
        oInfo.EnvironmentVariables("MONO_IOMAP") = "all"
        If sMailbox IsNot Nothing Then
            Dim sFile As String = IO.Path.GetTempFileName
            IO.File.WriteAllText(sFile, sMailbox)
            oInfo.EnvironmentVariables("OUTLOOKMODEL_MAILBOX") = sFile
        End If
        Process = Process.Start(oInfo)
        AddHandler Process.OutputDataReceived, Sub(s, e)
                                                   SyncLock m_Output
                                                       m_Output.AppendLine(e.Data)
                                                   End SyncLock
                                               End Sub
        AddHandler Process.ErrorDataReceived, Sub(s, e)
                                                  SyncLock m_Output
                                                      m_Output.AppendLine("ERR " & e.Data)
                                                  End SyncLock
                                              End Sub
        Process.BeginOutputReadLine()
        Process.BeginErrorReadLine()
        Dim oWatch As Stopwatch = Stopwatch.StartNew
        Do
            Try
                If Config.IsReady Then Exit Do
            Catch ex As Exception
                If oWatch.Elapsed.TotalSeconds > 30 Then Throw New Exception("exited=" & Process.HasExited & " " & ex.ToString & Output)
                Threading.Thread.Sleep(200)
            End Try
        Loop
    End Sub

    Public Function Config() As DeviceConfig
        Return CType(Activator.CreateInstance(GetType(DeviceConfig), Nothing, New Object() {New UrlAttribute(Url)}), DeviceConfig)
    End Function

    Public Function Device() As DeviceSrv
        Return CType(Activator.CreateInstance(GetType(DeviceSrv), Nothing, New Object() {New UrlAttribute(Url)}), DeviceSrv)
    End Function

    ''' <summary>
    ''' What the server has written to standard output so far.
    ''' </summary>
    Public ReadOnly Property Output As String
        Get
            SyncLock m_Output
                Return m_Output.ToString
            End SyncLock
        End Get
    End Property

    Public Function Ended(Optional ByVal iSeconds As Integer = 10) As Boolean
        Return Process.WaitForExit(iSeconds * 1000)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Process.HasExited Then Process.Kill()
        Process.WaitForExit()
    End Sub

End Class

''' <summary>
''' Mailbox files and configurations of the tests' own.
''' </summary>
Public Module TestData

    ''' <summary>
    ''' A mailbox of one profile, Test, with one store whose IPM_SUBTREE holds these folders.
    ''' </summary>
    Public Function Mailbox(ByVal sFolders As String, Optional ByVal sGal As String = "") As String
        Return "<Mailbox><Profile Name=""Test""><Store Name=""Store"" Default=""1""><Folder Name=""""><Folder Name=""IPM_SUBTREE"">" &
            sFolders & "</Folder></Folder></Store><GAL>" & sGal & "</GAL></Profile></Mailbox>"
    End Function

    Public Function Folder(ByVal sName As String, ByVal sClass As String, ByVal sItems As String, Optional ByVal bDefault As Boolean = True) As String
        Return "<Folder Name=""" & sName & """ Class=""" & sClass & """ Default=""" & If(bDefault, 1, 0) & """>" & sItems & "</Folder>"
    End Function

    Public Function Iso(ByVal dDate As Date) As String
        Return dDate.ToString("s")
    End Function

    ''' <summary>
    ''' A configuration from "Name=Value" pairs; the profile is Outlook unless one is given.
    ''' </summary>
    Public Function Cfg(ParamArray aPairs As String()) As String
        Dim sXml As String = If(aPairs.Any(Function(s) s.StartsWith("Profile=")), "", "<Profile>Outlook</Profile>")
        For Each sPair As String In aPairs
            Dim aPair As String() = sPair.Split("="c)
            sXml &= "<" & aPair(0) & ">" & aPair(1) & "</" & aPair(0) & ">"
        Next
        Return "<Configuration>" & sXml & "</Configuration>"
    End Function

    ''' <summary>
    ''' Whether the test holds within five seconds.
    ''' </summary>
    Public Function Eventually(ByVal oTest As Func(Of Boolean)) As Boolean
        Dim oWatch As Stopwatch = Stopwatch.StartNew
        While Not oTest() AndAlso oWatch.ElapsedMilliseconds < 5000
            Threading.Thread.Sleep(100)
        End While
        Return oTest()
    End Function

    ''' <summary>
    ''' A DeviceSrv of the server, initialized with these settings and loaded.
    ''' </summary>
    Public Function Loaded(ByVal srv As Server, ParamArray aPairs As String()) As DeviceSrv
        Dim oDevice As DeviceSrv = srv.Device
        Assert.Equal("SUCCESS", oDevice.Initialize(Cfg(aPairs)).Status)
        Assert.Equal("SUCCESS", oDevice.Load.Status)
        Return oDevice
    End Function

    ''' <summary>
    ''' The values of one field in each entity of a packet or of a result's packet.
    ''' </summary>
    Public Function Values(ByVal sXml As String, ByVal sField As String) As String()
        Dim oPacket As dbPacket = UCDatabase.StringToPacket(sXml)
        Return If(oPacket("Entities"), oPacket("Packet\Entities")).SubPackets.Select(Function(o) o.Value(sField)).ToArray
    End Function

End Module
