''' <summary>
''' An event-log viewer window that lists the entries for the selection held in the shared clEvent
''' object, whose MachineName, Log and SourceName are read and written here. The FrmDef dialog reads
''' and writes them too. On load it installs the column sorter, defaults the machine to the local
''' one and fills the list. Open, delete, export and clear go through FrmDef, which is given an
''' operation id. New log, export of the current source and properties act directly. After every
''' dialog or new log the list and title are reloaded from clEvent.
''' </summary>
Public Class FrmMain

    ''' <summary>
    ''' Kept as a field so that ColumnClick can read the current column and order between sorts
    ''' before changing them.
    ''' </summary>
    Private lvwColumnSorter As New ListViewColumnSorter

    Private Sub FrmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lvwEvent.ListViewItemSorter = lvwColumnSorter
        ' An empty machine name falls back to the local machine, so the first EventLoad always has
        ' a machine to read from.
        If clEvent.MachineName = "" Then clEvent.MachineName = Environment.MachineName
        CaricaLog()
    End Sub

    ''' <summary>
    ''' Reloads the list with the entries of the shared selection (clEvent) and shows it in the title.
    ''' </summary>
    Private Sub CaricaLog()
        Cursor = Cursors.WaitCursor
        clEvent.EventLoad(lvwEvent)
        Cursor = Cursors.Arrow
        ' The title is rebuilt on every reload so that a previous source does not linger, e.g.
        ' "Visualizzatore eventi - CalmeTecProva \ AltraSrc".
        Me.Text = "Visualizzatore eventi"
        If clEvent.SourceName <> "" Then Me.Text &= " - " & clEvent.Log & " \ " & clEvent.SourceName
    End Sub

    ''' <summary>
    ''' The dialog is modal, so the reload runs only after it closes and picks up whatever it
    ''' changed in clEvent. Forms shown with ShowDialog are not disposed on close, hence the
    ''' explicit Dispose.
    ''' </summary>
    Private Sub Operazione(ByVal IdOp As IdOperation)
        Dim frmOp As New FrmDef
        frmOp.IdOp = IdOp
        frmOp.ShowDialog()
        frmOp.Dispose()
        CaricaLog()
    End Sub

    Private Sub mnuApri_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuApri.Click
        Operazione(IdOperation.Open)
    End Sub

    Private Sub mnuNuovo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuNuovo.Click
        ' The current log is offered as the default. An empty answer, which Cancel also returns,
        ' stops without changing the selection.
        Dim strLog As String = InputBox("Nome del log contenitore:", "Nuovo log", clEvent.Log)
        If strLog = "" Then Exit Sub
        Dim strSource As String = InputBox("Nome dell'applicazione:", "Nuovo log")
        If strSource = "" Then Exit Sub
        ' InserNewLog refuses an existing application: the viewer then shows the log it belongs to.
        If EventLog.SourceExists(strSource, clEvent.MachineName) Then strLog = EventLog.LogNameFromSourceName(strSource, clEvent.MachineName)
        clEvent.Log = strLog
        clEvent.SourceName = strSource
        clEvent.InserNewLog()
        CaricaLog()
    End Sub

    Private Sub mnuCancella_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCancella.Click
        Operazione(IdOperation.Delete)
    End Sub

    Private Sub mnuEsportaCorr_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEsportaCorr.Click
        ' Exporting the current log needs a chosen source, which also gives the default file name,
        ' e.g. "ViewerSrc.txt".
        If clEvent.SourceName = "" Then
            MsgBox("Nessun log aperto.", MsgBoxStyle.Information, "Mancata selezione")
            Exit Sub
        End If
        Dim dlgSalva As New SaveFileDialog
        dlgSalva.Filter = "File di testo (*.txt)|*.txt|Tutti i file (*.*)|*.*"
        dlgSalva.FileName = clEvent.SourceName & ".txt"
        If dlgSalva.ShowDialog(Me) = DialogResult.OK Then
            Cursor = Cursors.WaitCursor
            clEvent.ExportLog(dlgSalva.FileName, False)
            Cursor = Cursors.Arrow
            MsgBox("Esportazione effettuata con successo.", MsgBoxStyle.Information, "Operazione riuscita")
        End If
        ' The dialog is disposed whether or not the user saved.
        dlgSalva.Dispose()
    End Sub

    Private Sub mnuEsportaApp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEsportaApp.Click
        Operazione(IdOperation.ExportApplication)
    End Sub

    Private Sub mnuEsportaLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEsportaLog.Click
        Operazione(IdOperation.ExportLog)
    End Sub

    Private Sub mnuPulisci_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPulisci.Click
        Operazione(IdOperation.Clear)
    End Sub

    ''' <summary>
    ''' Shared by the menu item and a double-click. Only the first selected row is shown, and
    ''' nothing happens when no row is selected.
    ''' </summary>
    Private Sub mnuProprieta_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuProprieta.Click, lvwEvent.DoubleClick
        If lvwEvent.SelectedItems.Count > 0 Then clEvent.CallProperty(lvwEvent.SelectedItems(0))
    End Sub

    Private Sub mnuEsci_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEsci.Click
        Me.Close()
    End Sub

    Private Sub lvwEvent_ColumnClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles lvwEvent.ColumnClick
        ' The same column flips the order; another column sorts ascending.
        If e.Column = lvwColumnSorter.SortColumn And lvwColumnSorter.Order = SortOrder.Ascending Then
            lvwColumnSorter.Order = SortOrder.Descending
        Else
            lvwColumnSorter.Order = SortOrder.Ascending
        End If
        ' The column is stored only after the order is decided, because the check above compares
        ' against the previous column. Clicking a new column gives ascending, and clicking it
        ' again gives descending.
        lvwColumnSorter.SortColumn = e.Column
        lvwEvent.Sort()
    End Sub
End Class
