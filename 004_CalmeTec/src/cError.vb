' Sends unexpected application errors to a message box and to the event log. Initialize stores the
' target machine, log and source in one shared cEventRaiser. The two handlers, whose signatures
' fit the thread-exception and unhandled-exception events, show the error and then call RaiseEv
' with the error type, so Initialize must run before either handler fires.
Imports System.Threading
Imports System.Diagnostics
Imports CalmeTec.NetEventRaiser


Public Class cError

    Private Shared ClRaise As cEventRaiser = New cEventRaiser

    Public Shared Sub Initialize(ByVal MachineName As String, ByVal LogName As String, ByVal SourceName As String)

        ClRaise.MachineName = MachineName
        ClRaise.Log = LogName
        ClRaise.SourceName = SourceName
    End Sub
    Public Shared Sub ThreadException(ByVal sender As System.Object, ByVal e As System.Threading.ThreadExceptionEventArgs)

        MessageBox.Show(e.Exception.Message & " - " & e.Exception.ToString, "Errore imprevisto", MessageBoxButtons.OK, MessageBoxIcon.Information)
        ' Only the message text is logged, while the box above also shows the full exception text.
        ClRaise.MessageString = e.Exception.Message
        ClRaise.TypeEvent = EventLogEntryType.Error
        ClRaise.RaiseEv()
    End Sub

    Public Shared Sub UnhandledExceptionFilter(ByVal sender As System.Object, ByVal e As System.UnhandledExceptionEventArgs)


        MsgBox(e.ExceptionObject.ToString, MsgBoxStyle.OkOnly + MsgBoxStyle.Information, "Errore imprevisto")
        ClRaise.MessageString = e.ExceptionObject.ToString
        ClRaise.TypeEvent = EventLogEntryType.Error
        ClRaise.RaiseEv()
    End Sub
End Class
