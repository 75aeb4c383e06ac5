Imports CalmeTec
Imports CalmeTec.NetEventRaiser

' Writes one entry through cEventRaiser, then opens the event viewer: on its own (modal), or with
' "/mdi" as a maximised child of an MDI window whose File menu takes the viewer's items.
Module Program
    Sub Main(ByVal args() As String)
        cError.Initialize(Environment.MachineName, "CalmeTecEsempio", "CalmeTecExample")
        AddHandler Application.ThreadException, AddressOf cError.ThreadException

        Dim clRaise As New cEventRaiser
        clRaise.MachineName = Environment.MachineName
        clRaise.Log = "CalmeTecEsempio"
        clRaise.SourceName = "CalmeTecExample"
        clRaise.MessageString = "Esempio avviato il " & Now
        clRaise.TypeEvent = EventLogEntryType.Information
        clRaise.RaiseEv()

        If args.Length > 0 AndAlso args(0) = "/mdi" Then
            Dim frmMdi As New Form
            frmMdi.IsMdiContainer = True
            frmMdi.Text = "Esempio CalmeTec"
            frmMdi.Size = New Drawing.Size(900, 600)
            frmMdi.Menu = New MainMenu
            frmMdi.Menu.MenuItems.Add("&File").MenuItems.Add("&Esci", Sub() frmMdi.Close())
            AddHandler frmMdi.Load, Sub() cEventManager.Main(frmMdi)
            Application.Run(frmMdi)
        Else
            cEventManager.Main()
        End If
    End Sub
End Module
