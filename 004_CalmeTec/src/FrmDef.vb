''' <summary>
''' A dialog for choosing a domain, a machine, an event log container and a source, and then
''' opening, deleting a source, exporting or clearing through the shared clEvent object. The caller
''' sets IdOp before the form loads. Load fills the lists from clEvent's current values and
''' rearranges the layout for that operation. Changing the machine or the log refills the dependent
''' lists. cmdApri copies the selection into clEvent, runs the chosen clEvent call and restores the
''' previous values. Open and a double-click instead close the form and leave the selection in
''' clEvent for the caller.
''' </summary>
Public Class FrmDef
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Load reads this to choose the title and layout, so it must be set before the form is shown;
    ''' cmdApri compares it against the same IdOperation members.
    ''' </summary>
    Public IdOp As Integer   '0 = Apri 2 = Delete log applicazione

    Private Sub cmdChiudi_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdChiudi.Click
        Me.Close()
    End Sub

    Private Sub FrmDef_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The machine list is filled before cboNM.Text is assigned, so the current machine can
        ' match an entry.
        clEvent.PopolaCboMachineName(cboNM)

        txtDominio.Text = clEvent.NetWorkName
        cboNM.Text = clEvent.MachineName
        cboLog.Text = clEvent.Log

        lstSource.SelectedItem = clEvent.SourceName

        Select Case IdOp
            Case IdOperation.Open
                Me.Text = "Apri Log"
                cmdApri.Text = "Apri"
            Case IdOperation.Delete
                Me.Text = "Cancella Log Applicazione"
                cmdApri.Text = "Cancella"
            Case IdOperation.ExportApplication
                Me.Text = "Seleziona applicazione"
                cmdApri.Text = "Esporta"
                ' The path joins the startup folder, "LogEvent" and the current date-time, with
                ' "/" and ":" changed to "." so the name is valid on Windows; a time of 10:15:00
                ' becomes 10.15.00.
                txtFileName.Text = Application.StartupPath & "\LogEvent" & Replace(Replace(Now, "/", "."), ":", ".") & ".txt"
                ' The form grows by 60 and every form control outside the destination group moves
                ' down 60, which leaves room for the group placed at the top.
                Me.Height += 60
                GrpDestinazione.Visible = True
                GrpDestinazione.Top = 5
                Dim ctrl As Control
                For Each ctrl In Me.Controls
                    If Not ctrl.Name = GrpDestinazione.Name And Not ctrl.Name = txtFileName.Name And Not ctrl.Name = cmdSfoglia.Name And Not ctrl.Name = lblFile.Name Then
                        ctrl.Top += 60
                    End If
                Next

            Case IdOperation.ExportLog
                Me.Text = "Seleziona Contenitore"
                cmdApri.Text = "Esporta"
                txtFileName.Text = Application.StartupPath & "\LogEvent" & Replace(Replace(Now, "/", "."), ":", ".") & ".txt"
                ' The controls still move down 60, but the form shrinks by 60 because the hidden
                ' source list frees more space than the group needs.
                Me.Height -= 60
                GrpDestinazione.Visible = True
                GrpDestinazione.Top = 5
                lstSource.Visible = False
                Dim ctrl As Control
                For Each ctrl In Me.Controls
                    If Not ctrl.Name = GrpDestinazione.Name And Not ctrl.Name = txtFileName.Name And Not ctrl.Name = cmdSfoglia.Name And Not ctrl.Name = lblFile.Name Then
                        ctrl.Top += 60
                    End If
                Next
            Case IdOperation.Clear
                Me.Text = "Selezione Contenitore"
                cmdApri.Text = "Pulisci"

                ' Clear shows no destination group and hides the source list, so only shrinking is
                ' needed.
                Me.Height -= 120
                lstSource.Visible = False

        End Select
    End Sub

    Private Sub cboLog_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboLog.SelectedIndexChanged
        If cboLog.SelectedItem Is Nothing Then
            Exit Sub
        End If

        ' clEvent.Log is switched only long enough for PopolaLstSource to list the sources of the
        ' chosen log, then put back, so browsing does not change the committed log.
        Dim stroldLog As String
        stroldLog = clEvent.Log

        clEvent.Log = cboLog.SelectedItem
        Cursor = Cursors.WaitCursor
        clEvent.PopolaLstSource(lstSource)
        Cursor = Cursors.Arrow

        clEvent.Log = stroldLog
    End Sub

    Private Sub cmdApri_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdApri.Click
        If cboNM.SelectedItem Is Nothing Or cboLog.SelectedItem Is Nothing Then
            MsgBox("Per questa operazione è necessario selezionare un nome macchina, un log contenitore e un'applicazione.", MsgBoxStyle.Information, "Mancata selezione")
            Exit Sub
        End If

        ' ExportLog and Clear act on the whole log, so they need no source.
        If lstSource.SelectedItem Is Nothing And IdOp <> IdOperation.ExportLog And IdOp <> IdOperation.Clear Then
            MsgBox("Per questa operazione è necessario selezionare un'applicazione.", MsgBoxStyle.Information, "Mancata selezione")
            Exit Sub
        End If

        Dim strOldNetWork As String
        Dim strOldMachine As String
        Dim strOldLog As String
        Dim strOldSource As String

        ' Saving all four values lets each operation act on the form's selection without
        ' permanently changing clEvent's state.
        strOldNetWork = clEvent.NetWorkName
        strOldMachine = clEvent.MachineName
        strOldLog = clEvent.Log
        strOldSource = clEvent.SourceName
        clEvent.NetWorkName = txtDominio.Text
        clEvent.MachineName = cboNM.SelectedItem
        clEvent.Log = cboLog.Text
        ' This is Nothing for ExportLog and Clear when no source is selected.
        clEvent.SourceName = lstSource.SelectedItem

        Select Case IdOp
            Case IdOperation.Open
                ' The confirmed selection stays in clEvent for the caller to load.
                Me.Close()
                Exit Sub
            Case IdOperation.Delete
                If lstSource.SelectedItem Is Nothing Then Exit Sub
                ' Only the first selected source is deleted; the list is then refilled so the
                ' removed source disappears.
                clEvent.SourceName = lstSource.SelectedItems(0)
                clEvent.DeleteSource()
                If cboLog.SelectedItem Is Nothing Then Exit Sub

                clEvent.PopolaLstSource(lstSource)
            Case IdOperation.ExportApplication
                Cursor = Cursors.WaitCursor
                ' False is passed here with a source selected; the ExportLog case passes True and
                ' needs no source.
                clEvent.ExportLog(txtFileName.Text, False)
                Cursor = Cursors.Arrow
                MsgBox("Esportazione effettuata con successo.", MsgBoxStyle.Information, "Operazione riuscita")
                ' Close does not end this handler, so the restore at the end still runs after both
                ' exports.
                Me.Close()
            Case IdOperation.ExportLog
                Cursor = Cursors.WaitCursor
                clEvent.ExportLog(txtFileName.Text, True)

                Cursor = Cursors.Arrow
                MsgBox("Esportazione effettuata con successo.", MsgBoxStyle.Information, "Operazione riuscita")
                Me.Close()
            Case IdOperation.Clear
                ' The three built-in logs are refused by name; only other logs reach ClearLog.
                If clEvent.Log = "Application" Or clEvent.Log = "Security" Or clEvent.Log = "System" Then
                    MsgBox("Impossibile cancellare il log di sistema.", MsgBoxStyle.Information, "Errore pulitura")
                Else
                    clEvent.ClearLog()
                    MsgBox("Pulitura Log :" & clEvent.Log & " effettuata con successo.", MsgBoxStyle.Information, "Operazione riuscita")
                End If
        End Select


        ' The restore runs for every case except Open and the early exits in Delete, which leave
        ' the form's values in clEvent.
        clEvent.NetWorkName = strOldNetWork
        clEvent.MachineName = strOldMachine
        clEvent.Log = strOldLog
        clEvent.SourceName = strOldSource

    End Sub

    Private Sub cmdSfoglia_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSfoglia.Click
        ' The dialog starts from the generated name and is disposed right after use.
        Dim dlgSalva As New SaveFileDialog
        dlgSalva.FileName = txtFileName.Text
        If dlgSalva.ShowDialog(Me) = DialogResult.OK Then txtFileName.Text = dlgSalva.FileName
        dlgSalva.Dispose()
    End Sub

    Private Sub cboNM_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboNM.SelectedIndexChanged
        If cboNM.SelectedItem Is Nothing Then
            Exit Sub
        End If

        ' Unlike a log change, a machine change is written to clEvent and kept, because
        ' PopolaCboLog reads the machine from clEvent.
        clEvent.MachineName = cboNM.SelectedItem
        clEvent.PopolaCboLog(cboLog)
    End Sub

    Private Sub txtDominio_Validated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtDominio.Validated
        ' The machine list is refilled each time the domain box passes validation on leaving it.
        clEvent.PopolaCboMachineName(cboNM)
    End Sub

    Private Sub lstSource_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstSource.DoubleClick

        If cboNM.SelectedItem Is Nothing Or cboLog.SelectedItem Is Nothing Or lstSource.SelectedItem Is Nothing Then
            MsgBox("Per visualiazzare il log è necessario selezionare un nome macchina, un log contenitore e un'applicazione.", MsgBoxStyle.Information, "Mancata selezione")
            Exit Sub
        End If

        ' Like Open, this commits the log, machine and source to clEvent without restoring them,
        ' then closes the form.
        clEvent.Log = cboLog.Text
        clEvent.MachineName = cboNM.SelectedItem
        clEvent.SourceName = lstSource.SelectedItem
        Me.Close()
    End Sub
End Class
