Imports CalmeTec
Imports CalmeTec.NetEventRaiser

''' <summary>
''' These tests use the real event log "CalmeTecProva" on the local machine. FreshLog deletes it, so
''' each test starts with no entries.
''' </summary>
Public Class EventTests
    Const LogName As String = "CalmeTecProva"

    Private Shared Function Entries(ByVal log As String) As EventLogEntry()
        Return New EventLog(log, Environment.MachineName).Entries.Cast(Of EventLogEntry)().ToArray()
    End Function

    Private Shared Sub Raise(ByVal source As String, ByVal msg As String, ByVal type As EventLogEntryType)
        ' The raiser is configured entirely through properties before RaiseEv is called.
        Dim clRaise As New cEventRaiser With {.MachineName = Environment.MachineName, .Log = LogName, .SourceName = source, .MessageString = msg, .TypeEvent = type}
        clRaise.RaiseEv()
    End Sub

    Private Shared Sub FreshLog()
        If EventLog.Exists(LogName) Then EventLog.Delete(LogName)
    End Sub

    <Fact>
    Sub RaiseEv_creates_the_missing_source_then_writes()
        FreshLog()
        Raise("ProvaSrc", "primo", EventLogEntryType.Warning)
        Raise("ProvaSrc", "secondo", EventLogEntryType.Error)
        Dim e() As EventLogEntry = Entries(LogName)
        ' The first RaiseEv for a missing source creates it and writes an Information "Creazione
        ' Log" entry before the message, so two raises give three entries.
        Assert.Equal({"Creazione Log", "primo", "secondo"}, e.Select(Function(x) x.Message))
        Assert.Equal({"Information", "Warning", "Error"}, e.Select(Function(x) x.EntryType.ToString()))
        Assert.All(e, Sub(x) Assert.Equal("ProvaSrc", x.Source))
    End Sub

    <Fact>
    Sub cError_handlers_show_the_error_then_log_it()
        FreshLog()
        ' Initialize fixes the machine, log and source that both handlers write to.
        cError.Initialize(Environment.MachineName, LogName, "ProvaErr")
        Dim boxes As New List(Of String)
        ' Answer has to be armed before the handlers run, because each handler shows a modal
        ' message box.
        Answer(CloseBox(boxes), CloseBox(boxes))
        cError.ThreadException(Nothing, New Threading.ThreadExceptionEventArgs(New InvalidOperationException("guasto")))
        cError.UnhandledExceptionFilter(Nothing, New UnhandledExceptionEventArgs(New ArgumentException("rotto"), False))
        Assert.Equal({"Errore imprevisto", "Errore imprevisto"}, boxes.Select(Function(b) b.Split("|"c).Last()))
        Dim e() As EventLogEntry = Entries(LogName)
        ' Entry 0 is the creation entry. ThreadException logs only the message, while the
        ' unhandled filter logs the full exception text as an Error.
        Assert.Equal("guasto", e(1).Message)
        Assert.StartsWith("System.ArgumentException: rotto", e(2).Message)
        Assert.Equal(EventLogEntryType.Error, e(2).EntryType)
    End Sub

    ''' <summary>FrmDef as the user fills it: machine, container, application, then the button.</summary>
    Private Shared Function FillDef(ByVal source As String, Optional ByVal file As String = Nothing) As Tuple(Of String, Action(Of Form))
        ' The first machine and the test log are chosen. A Nothing source leaves none selected,
        ' which is how a whole log is exported or cleared.
        Return [On]("FrmDef", Sub(f)
                   Find(Of ComboBox)(f, "cboNM").SelectedIndex = 0
                   Find(Of ComboBox)(f, "cboLog").SelectedItem = LogName
                   If source IsNot Nothing Then Find(Of ListBox)(f, "lstSource").SelectedItem = source
                   If file IsNot Nothing Then Find(Of TextBox)(f, "txtFileName").Text = file
                   Find(Of Button)(f, "cmdApri").PerformClick()
               End Sub)
    End Function

    Private Shared Function Item(ByVal menu As Menu, ByVal text As String) As MenuItem
        ' The search covers only the first top-level menu and matches the text exactly, including
        ' the "&".
        Return menu.MenuItems(0).MenuItems.Cast(Of MenuItem)().First(Function(m) m.Text = text)
    End Function

    ''' <summary>An InputBox answered with the text typed.</summary>
    Private Shared Function Typed(ByVal text As String) As Tuple(Of String, Action(Of Form))
        ' The InputBox window is matched by its type name "Form", and its first TextBox and accept
        ' button are used.
        Return [On]("Form", Sub(f)
                                f.Controls.OfType(Of TextBox)().First().Text = text
                                CType(f.AcceptButton, Button).PerformClick()
                            End Sub)
    End Function

    <Fact>
    Sub FrmMain_opens_lists_sorts_shows_exports_and_clears_a_log()
        FreshLog()
        Raise("ViewerSrc", "b", EventLogEntryType.Warning)
        Raise("AltraSrc", "altro", EventLogEntryType.Information)
        Dim frm As New FrmMain
        frm.Show()
        Dim lvw As ListView = Find(Of ListView)(frm, "lvwEvent")

        Answer(FillDef("ViewerSrc"))
        Item(frm.Menu, "&Apri...").PerformClick()
        Assert.Equal(2, lvw.Items.Count)
        ' Each row has 8 columns. The image index is 0 for Information and 2 for Warning.
        Assert.Equal(8, lvw.Items(0).SubItems.Count)
        Assert.Equal({"Information", "Warning"}, lvw.Items.Cast(Of ListViewItem)().Select(Function(i) i.Text))
        Assert.Equal({0, 2}, lvw.Items.Cast(Of ListViewItem)().Select(Function(i) i.ImageIndex))
        Assert.Contains("ViewerSrc", frm.Text)

        ' OnColumnClick is protected, so it is invoked by reflection to raise ColumnClick without
        ' a mouse. The first click sorts column 0 ascending and the second sorts it descending,
        ' which puts "Warning" first.
        Dim onClick = GetType(ListView).GetMethod("OnColumnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        onClick.Invoke(lvw, {New ColumnClickEventArgs(0)})
        onClick.Invoke(lvw, {New ColumnClickEventArgs(0)})
        Assert.Equal("Warning", lvw.Items(0).Text)

        Dim shown As New List(Of String)
        Answer([On]("FrmProperty", Sub(f)
                   shown.Add(Find(Of Label)(f, "lblTipoVal").Text & "|" & Find(Of Label)(f, "lblOrigineVal").Text & "|" & Find(Of TextBox)(f, "txtDescrizioneVal").Text)
                   f.Close()
               End Sub))
        lvw.Items(0).Selected = True
        Item(frm.Menu, "P&roprietà").PerformClick()
        Assert.Equal({"Warning|ViewerSrc|b"}, shown)

        ' Nuovo log for an existing application is refused, and the viewer shows that application's log.
        Dim refused As New List(Of String)
        ' The log name typed in is overridden because the application already exists. InserNewLog
        ' then shows the "Log esistente" box, and the list shows AltraSrc's creation entry and its
        ' message.
        Answer(Typed("LogInesistente"), Typed("AltraSrc"), CloseBox(refused))
        Item(frm.Menu, "&Nuovo log...").PerformClick()
        Assert.Equal({"Log esistente"}, refused)
        Assert.Equal({"AltraSrc", "AltraSrc"}, lvw.Items.Cast(Of ListViewItem)().Select(Function(i) i.SubItems(3).Text))
        Assert.EndsWith(LogName & " \ AltraSrc", frm.Text)

        Dim boxes As New List(Of String)
        Dim app As String = Path.Combine(NewDir(), "app.txt"), all As String = Path.Combine(NewDir(), "all.txt")
        ' Each export ends with one success box. The application export has two lines, and the
        ' whole-log export has four: the two creation entries plus one message from each source.
        Answer(FillDef("ViewerSrc", app), CloseBox(boxes))
        Item(frm.Menu, "Esporta a&pplicazione...").PerformClick()
        Answer(FillDef(Nothing, all), CloseBox(boxes))
        Item(frm.Menu, "Esporta &log...").PerformClick()
        Assert.Equal(2, File.ReadAllLines(app).Length)
        Assert.StartsWith("Warning   ViewerSrc   ", File.ReadAllLines(app)(1))
        Assert.Equal(4, File.ReadAllLines(all).Length)

        ' After clearing, FrmDef is shown again and is closed with cmdChiudi. The boxes list then
        ' holds three captions: two exports and the clear.
        Answer(FillDef(Nothing), CloseBox(boxes), [On]("FrmDef", Sub(f) Find(Of Button)(f, "cmdChiudi").PerformClick()))
        Item(frm.Menu, "P&ulisci log...").PerformClick()
        Assert.Equal(0, lvw.Items.Count)
        Assert.Empty(Entries(LogName))
        Assert.Equal(3, boxes.Count)
        frm.Close()
    End Sub

    <Fact>
    Sub with_an_MDI_owner_the_viewer_is_a_maximised_child_and_its_File_items_join_the_owner_menu()
        Dim owner As New Form With {.IsMdiContainer = True, .Menu = New MainMenu}
        owner.Menu.MenuItems.Add("&File").MenuItems.Add("&Esci")
        owner.Show()
        ' Passing an MDI owner makes the viewer a maximised child instead of a modal window.
        cEventManager.Main(owner)
        Dim child As Form = owner.MdiChildren.Single()
        Assert.Equal("FrmMain", child.Name)
        Assert.Equal(FormWindowState.Maximized, child.WindowState)
        Dim texts = owner.Menu.MenuItems(0).MenuItems.Cast(Of MenuItem)().Select(Function(m) m.Text).ToList()
        ' The viewer's first three items come first, no separators are copied, and the owner's
        ' "&Esci" appears only once.
        Assert.Equal({"&Apri...", "&Nuovo log...", "&Cancella log applicazione..."}, texts.Take(3))
        Assert.Contains("P&ulisci log...", texts)
        Assert.DoesNotContain("-", texts)
        Assert.Single(texts, "&Esci")
        Assert.Equal(1, child.MergedMenu.MenuItems.Count)
        ' The owner gets copies: the viewer keeps its own menu, and closing it leaves the owner's intact.
        Assert.Empty(owner.Menu.MenuItems(0).MenuItems.Cast(Of MenuItem)().Intersect(child.Menu.MenuItems(0).MenuItems.Cast(Of MenuItem)()))
        ' The viewer's own File menu keeps all 11 of its items.
        Assert.Equal(11, child.Menu.MenuItems(0).MenuItems.Count)
        Dim closed As Boolean
        Answer([On]("FrmDef", Sub(f)
                                   closed = True
                                   Find(Of Button)(f, "cmdChiudi").PerformClick()
                               End Sub))
        ' Clicking the owner's copy of "&Apri..." opens FrmDef, which shows that the copy still
        ' runs the viewer's handler.
        Item(owner.Menu, "&Apri...").PerformClick()
        Assert.True(closed)
        child.Close()
        owner.Dispose()
    End Sub

    <Fact>
    Sub the_source_list_keeps_a_name_that_begins_another()
        FreshLog()
        Raise("ProvaLunga", "a", EventLogEntryType.Information)
        Raise("Prova", "b", EventLogEntryType.Information)
        Dim lst As New ListBox
        Call New cEventObject With {.MachineName = Environment.MachineName, .Log = LogName}.PopolaLstSource(lst)
        ' Both sources are kept even though "Prova" is a prefix of "ProvaLunga", and they are
        ' listed in alphabetical order.
        Assert.Equal({"Prova", "ProvaLunga"}, lst.Items.Cast(Of String)())
    End Sub

    <Fact>
    Sub machine_names_fall_back_to_this_machine_without_a_directory()
        ' With an empty NetWorkName the machine list still contains the local machine, and filling
        ' the combo first clears its old items.
        Dim clObj As New cEventObject With {.NetWorkName = ""}
        Assert.Contains(Environment.MachineName, clObj.GetMachineNames().Cast(Of String)())
        Dim cbo As New ComboBox
        cbo.Items.Add("vecchio")
        clObj.PopolaCboMachineName(cbo)
        Assert.Equal({Environment.MachineName}, cbo.Items.Cast(Of String)())
    End Sub
End Class
