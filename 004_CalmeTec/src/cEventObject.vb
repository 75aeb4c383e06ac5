' Wraps Windows event log tasks for one log, machine and source, held in the properties, and fills
' Windows Forms controls from them. EventLoad lists the entries of the source into a ListView
' through LvwAddEventItem, and CallProperty reads that item's columns back by index to fill a
' detail dialog. Other methods register or delete the source, list logs, sources and directory
' computers into combo and list boxes, export entries to a text file through GetEntryInfo, and
' clear the log. Each method opens its own EventLog, so the properties must be set before the
' call.
Imports System.Text
Imports System.Diagnostics
Imports System.DirectoryServices
Imports System.IO
Public Class cEventObject

#Region " ENUMERAZIONI "

#End Region

#Region " DICHIARAZIONI "

    Public m_MachineName As String
    Public m_Log As String
    Public m_SourceName As String
    Public m_NetWorkName As String

#End Region

#Region " PROPRIETA'"

    Public Property MachineName() As String

        Get
            Return m_MachineName
        End Get
        Set(ByVal Value As String)
            m_MachineName = Value
        End Set
    End Property

    Public Property Log() As String

        Get
            Return m_Log
        End Get
        Set(ByVal Value As String)
            m_Log = Value
        End Set
    End Property

    Public Property SourceName() As String

        Get
            Return m_SourceName
        End Get
        Set(ByVal Value As String)
            m_SourceName = Value
        End Set
    End Property

    Public Property NetWorkName() As String

        Get
            Return m_NetWorkName
        End Get
        Set(ByVal Value As String)
            m_NetWorkName = Value
        End Set
    End Property

#End Region

#Region " METODI "

    ''' <summary>
    ''' When Log, MachineName or SourceName is empty the method returns before clearing, so the
    ''' ListView keeps what it showed before.
    ''' </summary>
    Public Sub EventLoad(ByVal lvw As ListView)

        Dim MyLog As New EventLog
        Dim oEntry As EventLogEntry
        'Se sono vuoti i parametri principali, esco
        If Log = "" Or MachineName = "" Or SourceName = "" Then Exit Sub
        lvw.Items.Clear()

        MyLog.Log = Log
        MyLog.MachineName = MachineName

        For Each oEntry In MyLog.Entries
            ' Sources are compared upper-cased, so an entry from "myapp" is listed when SourceName
            ' is "MyApp".
            If UCase(oEntry.Source) = UCase(SourceName) Then LvwAddEventItem(lvw, oEntry)
        Next

    End Sub

    ''' <summary>
    ''' Builds one row whose Text is the entry type and whose subitems 1 to 7 are date, time,
    ''' source, category, instance id, user and machine. The full message goes in Tag. CallProperty
    ''' relies on exactly this order.
    ''' </summary>
    Public Sub LvwAddEventItem(ByVal lvw As ListView, ByVal Entry As EventLogEntry)

        Dim EventItem As ListViewItem = lvw.Items.Add(Entry.EntryType.ToString)

        ' Entry types other than these three, such as the audit types, keep the default ImageIndex
        ' of -1, so the row shows no icon.
        Select Case Entry.EntryType

            Case EventLogEntryType.Information

                EventItem.ImageIndex = 0

            Case EventLogEntryType.Error

                EventItem.ImageIndex = 1

            Case EventLogEntryType.Warning

                EventItem.ImageIndex = 2

        End Select

        EventItem.Tag = Entry.Message
        EventItem.SubItems.Add(Entry.TimeGenerated.Date)
        ' The time is hours and minutes padded to two digits, so 9:05:40 becomes "09:05" and the
        ' seconds are dropped.
        EventItem.SubItems.Add(Entry.TimeGenerated.Hour.ToString("00") & ":" & _
            Entry.TimeGenerated.Minute.ToString("00"))
        EventItem.SubItems.Add(Entry.Source)
        EventItem.SubItems.Add(Entry.Category)
        EventItem.SubItems.Add(Entry.InstanceId)
        EventItem.SubItems.Add(Entry.UserName)
        EventItem.SubItems.Add(Entry.MachineName)

    End Sub

    ''' <summary>
    ''' Expects an item built by LvwAddEventItem. An item with fewer than eight columns makes the
    ''' SubItems indexer throw.
    ''' </summary>
    Public Sub CallProperty(ByVal EventItem As ListViewItem)

        Dim frmShowProp As New FrmProperty()

        With frmShowProp

            .lblTipoVal.Text = EventItem.Text
            .lblDataVal.Text = EventItem.SubItems(1).Text
            .lblOraVal.Text = EventItem.SubItems(2).Text
            .lblOrigineVal.Text = EventItem.SubItems(3).Text
            .lblCategoriaVal.Text = EventItem.SubItems(4).Text
            .lblIdEVentVal.Text = EventItem.SubItems(5).Text
            .lblUtenteVal.Text = EventItem.SubItems(6).Text
            .lblComputerVal.Text = EventItem.SubItems(7).Text
            .txtDescrizioneVal.Text = EventItem.Tag

        End With

        frmShowProp.ShowDialog()
        frmShowProp.Dispose()

    End Sub

    ''' <summary>
    ''' Registers SourceName for Log on MachineName and writes a "Creazione Log" information entry
    ''' under it. If the source already exists under any log on that machine, it only shows a
    ''' message box and writes nothing.
    ''' </summary>
    Public Sub InserNewLog()

        Dim oEventLog As New EventLog
        Dim oEventSource As EventSourceCreationData

        oEventLog.Log = Log

        'Se la sorgente è già presente, esco
        If EventLog.SourceExists(SourceName, MachineName) Then
            MsgBox("Esiste già una definizione del log per questa applicazione.",
            MsgBoxStyle.OkOnly Or MsgBoxStyle.Information, "Log esistente")
            Exit Sub

        End If

        oEventSource = New EventSourceCreationData(SourceName, Log)

        oEventSource.MachineName = MachineName
        EventLog.CreateEventSource(oEventSource)
        oEventLog.MachineName = MachineName
        oEventLog.Source = SourceName
        oEventLog.WriteEntry("Creazione Log", EventLogEntryType.Information)

    End Sub

    Public Sub PopolaCboLog(ByVal cbo As ComboBox)

        Dim oLogs() As EventLog
        Dim lngCounter As Long

        cbo.Items.Clear()
        oLogs = EventLog.GetEventLogs(MachineName)

        For lngCounter = 0 To UBound(oLogs)
            cbo.Items.Add(oLogs(lngCounter).Log)

        Next

    End Sub

    Public Sub PopolaLstSource(ByVal lst As ListBox)

        Dim oEventLog As New EventLog
        Dim oEntry As EventLogEntry
        Dim strApp As String

        oEventLog.Log = Log
        oEventLog.MachineName = MachineName

        strApp = ""
        lst.Items.Clear()

        For Each oEntry In oEventLog.Entries

            ' strApp holds the last source seen, so runs of entries from the same source skip the
            ' SourceExists lookup. FindStringExact keeps runs that are not next to each other from
            ' adding the same source twice.
            If UCase(strApp) <> UCase(oEntry.Source) AndAlso EventLog.SourceExists(oEntry.Source, MachineName) Then

                strApp = oEntry.Source
                If lst.FindStringExact(strApp) < 0 Then lst.Items.Add(strApp)

            End If

        Next
        ' Turning Sorted on after filling sorts the items already added, so the list ends up
        ' alphabetical.
        lst.Sorted = True

    End Sub

    Public Sub DeleteSource()

        If EventLog.SourceExists(SourceName, MachineName) Then EventLog.DeleteEventSource(SourceName, MachineName)

    End Sub

    ''' <summary>
    ''' Writes one GetEntryInfo line for each entry of Log whose source matches SourceName
    ''' case-insensitively, or for every entry when EntireLog is True.
    ''' </summary>
    Public Sub ExportLog(ByVal FileName As String, Optional ByVal EntireLog As Boolean = False)

        Dim oMainEventLog As New EventLog(Log, MachineName)
        Dim oEntry As EventLogEntry = Nothing
        Dim oOutputLog As StreamWriter

        ' CreateText replaces any existing file and runs before any entry is read. A failure while
        ' reading therefore leaves a partial file, though Finally still closes the writer.
        oOutputLog = File.CreateText(FileName)

        oMainEventLog.Log = Log
        oMainEventLog.MachineName = MachineName

        Try
            For Each oEntry In oMainEventLog.Entries
                If UCase(oEntry.Source) = UCase(SourceName) Or EntireLog Then
                    oOutputLog.WriteLine(GetEntryInfo(oEntry))
                End If
            Next
        Finally
            oOutputLog.Close()
        End Try
        oMainEventLog.Dispose()
        If oEntry IsNot Nothing Then oEntry.Dispose()

    End Sub
    ''' <summary>
    ''' Joins type, source, category, instance id, user, machine and message, each followed by three
    ''' spaces, including the last. A message that contains line breaks spreads one entry over
    ''' several lines of the export.
    ''' </summary>
    Public Function GetEntryInfo(ByVal Entry As EventLogEntry) As String

        Dim oSb As New StringBuilder(200)


        oSb.Append(Entry.EntryType.ToString)     'Tipo
        oSb.Append("   ")
        oSb.Append(Entry.Source)                 'Origine
        oSb.Append("   ")
        oSb.Append(Entry.Category)               'Categoria
        oSb.Append("   ")
        oSb.Append(Entry.InstanceId)             'Id evento
        oSb.Append("   ")
        oSb.Append(Entry.UserName)               'Utente
        oSb.Append("   ")
        oSb.Append(Entry.MachineName)            'Computer
        oSb.Append("   ")

        oSb.Append(Entry.Message)                'Descrizione completa
        oSb.Append("   ")

        Return oSb.ToString

    End Function

    ''' <summary>
    ''' Clear empties the whole log on that machine, removing the entries of every source, not just
    ''' SourceName.
    ''' </summary>
    Public Sub ClearLog()

        Dim ElLog As New EventLog(Log, MachineName)

        ElLog.MachineName = MachineName
        ElLog.Log = Log

        ElLog.Clear()

    End Sub

    Public Sub PopolaCboMachineName(ByVal cbo As ComboBox)

        Dim colNet As Collection
        Dim intInd As Integer

        colNet = GetMachineNames()
        cbo.Items.Clear()

        ' A VB Collection is 1-based, so the loop runs from 1 to Count.
        For intInd = 1 To colNet.Count

            cbo.Items.Add(colNet(intInd))

        Next

        cbo.Sorted = True

    End Sub

    ''' <summary>
    ''' Searches the directory under NetWorkName for computer objects and strips "CN=" from each
    ''' entry name, so "CN=PC01" gives "PC01". Any exception appends the local machine name to
    ''' whatever was already gathered, so a failed search returns at least that name.
    ''' </summary>
    Public Function GetMachineNames() As Collection

        Dim oEntry As DirectoryEntry = New DirectoryEntry("LDAP://" + NetWorkName)
        Dim oSrch As DirectorySearcher = New DirectorySearcher(oEntry)
        Dim oResults As SearchResult
        Dim oFound As SearchResultCollection = Nothing
        Dim colMachines As New Collection

        oSrch.Filter = "(objectClass=computer)"

        Try

            oFound = oSrch.FindAll()
            For Each oResults In oFound

                colMachines.Add(oResults.GetDirectoryEntry().Name().ToString().Replace("CN=", ""))
            Next

        Catch ex As Exception

            colMachines.Add(Environment.MachineName)

        End Try
        If oFound IsNot Nothing Then oFound.Dispose()
        oSrch.Dispose()
        oEntry.Dispose()


        Return colMachines


    End Function
#End Region

End Class
