Imports System.Runtime.Remoting.Activation
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Ipc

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
        AddHandler Process.ErrorDataReceived, Sub(s, e) Return
        Process.BeginOutputReadLine()
        Process.BeginErrorReadLine()
        Dim oWatch As Stopwatch = Stopwatch.StartNew
        Do
            Try
                If Config.IsReady Then Exit Do
            Catch ex As Exception
                If oWatch.Elapsed.TotalSeconds > 30 Then Throw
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
