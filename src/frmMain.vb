' Log window for the server process; closing it shuts the whole server down.
Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Windows.Forms
Imports devCommon

Public Class frmMain

    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Public Delegate Sub Delegate_LogAdd(ByVal sText As String)
    Private Sub frmMain_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        On Error GoTo EH

        ' Quit kills the process, so nothing runs after this call returns.
        OutlookSrv.Quit()
        Exit Sub
EH:
        DealError(Err.Description & " @ devOutlookSrv.frmMain_FormClosed")
        Resume Next

    End Sub
    Public Sub LogAdd(ByVal sText As String)

        On Error GoTo EH

        ' Calls come from remoting and thread-pool threads, so the text is posted to the UI
        ' thread, and the caller returns without waiting for it to be added.
        If Me.InvokeRequired Then
            Me.BeginInvoke(New Delegate_LogAdd(AddressOf LogAdd), New Object() {sText})
            Exit Sub
        End If
        List.Items.Add(sText)
        Exit Sub
EH:
        DealError(Err.Description & " @ devOutlookSrv.LogAdd")
        Resume Next
    End Sub
    Private Sub List_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles List.DoubleClick
        On Error GoTo EH

        List.Items.Clear()
        Exit Sub
EH:
        DealError(Err.Description & " @ devOutlookSrv.List_DoubleClick")
        Resume Next

    End Sub
End Class
