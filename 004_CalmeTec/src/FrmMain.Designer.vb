<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmMain
    Inherits System.Windows.Forms.Form

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents mnuFile As System.Windows.Forms.MenuItem
    Friend WithEvents mnuApri As System.Windows.Forms.MenuItem
    Friend WithEvents mnuNuovo As System.Windows.Forms.MenuItem
    Friend WithEvents mnuCancella As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSep1 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEsportaCorr As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEsportaApp As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEsportaLog As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPulisci As System.Windows.Forms.MenuItem
    Friend WithEvents mnuProprieta As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSep2 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEsci As System.Windows.Forms.MenuItem
    Friend WithEvents lvwEvent As System.Windows.Forms.ListView
    Friend WithEvents colTipo As System.Windows.Forms.ColumnHeader
    Friend WithEvents colData As System.Windows.Forms.ColumnHeader
    Friend WithEvents colOra As System.Windows.Forms.ColumnHeader
    Friend WithEvents colOrigine As System.Windows.Forms.ColumnHeader
    Friend WithEvents colCategoria As System.Windows.Forms.ColumnHeader
    Friend WithEvents colEvento As System.Windows.Forms.ColumnHeader
    Friend WithEvents colUtente As System.Windows.Forms.ColumnHeader
    Friend WithEvents colComputer As System.Windows.Forms.ColumnHeader
    Friend WithEvents ImgLst As System.Windows.Forms.ImageList
    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla nell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.MainMenu1 = New System.Windows.Forms.MainMenu(Me.components)
        Me.mnuFile = New System.Windows.Forms.MenuItem
        Me.mnuApri = New System.Windows.Forms.MenuItem
        Me.mnuNuovo = New System.Windows.Forms.MenuItem
        Me.mnuCancella = New System.Windows.Forms.MenuItem
        Me.mnuSep1 = New System.Windows.Forms.MenuItem
        Me.mnuEsportaCorr = New System.Windows.Forms.MenuItem
        Me.mnuEsportaApp = New System.Windows.Forms.MenuItem
        Me.mnuEsportaLog = New System.Windows.Forms.MenuItem
        Me.mnuPulisci = New System.Windows.Forms.MenuItem
        Me.mnuProprieta = New System.Windows.Forms.MenuItem
        Me.mnuSep2 = New System.Windows.Forms.MenuItem
        Me.mnuEsci = New System.Windows.Forms.MenuItem
        Me.lvwEvent = New System.Windows.Forms.ListView
        Me.colTipo = New System.Windows.Forms.ColumnHeader
        Me.colData = New System.Windows.Forms.ColumnHeader
        Me.colOra = New System.Windows.Forms.ColumnHeader
        Me.colOrigine = New System.Windows.Forms.ColumnHeader
        Me.colCategoria = New System.Windows.Forms.ColumnHeader
        Me.colEvento = New System.Windows.Forms.ColumnHeader
        Me.colUtente = New System.Windows.Forms.ColumnHeader
        Me.colComputer = New System.Windows.Forms.ColumnHeader
        Me.ImgLst = New System.Windows.Forms.ImageList(Me.components)
        Me.SuspendLayout()
        '
        'MainMenu1
        '
        Me.MainMenu1.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuFile})
        '
        'mnuFile
        '
        Me.mnuFile.Index = 0
        Me.mnuFile.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuApri, Me.mnuNuovo, Me.mnuCancella, Me.mnuSep1, Me.mnuEsportaCorr, Me.mnuEsportaApp, Me.mnuEsportaLog, Me.mnuPulisci, Me.mnuProprieta, Me.mnuSep2, Me.mnuEsci})
        Me.mnuFile.Text = "&File"
        Me.mnuApri.Index = 0
        Me.mnuApri.Text = "&Apri..."
        Me.mnuNuovo.Index = 1
        Me.mnuNuovo.Text = "&Nuovo log..."
        Me.mnuCancella.Index = 2
        Me.mnuCancella.Text = "&Cancella log applicazione..."
        Me.mnuSep1.Index = 3
        Me.mnuSep1.Text = "-"
        Me.mnuEsportaCorr.Index = 4
        Me.mnuEsportaCorr.Text = "Esporta c&orrente..."
        Me.mnuEsportaApp.Index = 5
        Me.mnuEsportaApp.Text = "Esporta a&pplicazione..."
        Me.mnuEsportaLog.Index = 6
        Me.mnuEsportaLog.Text = "Esporta &log..."
        Me.mnuPulisci.Index = 7
        Me.mnuPulisci.Text = "P&ulisci log..."
        Me.mnuProprieta.Index = 8
        Me.mnuProprieta.Text = "P&roprietà"
        Me.mnuSep2.Index = 9
        Me.mnuSep2.Text = "-"
        Me.mnuEsci.Index = 10
        Me.mnuEsci.Text = "&Esci"
        '
        'lvwEvent
        '
        Me.lvwEvent.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colTipo, Me.colData, Me.colOra, Me.colOrigine, Me.colCategoria, Me.colEvento, Me.colUtente, Me.colComputer})
        Me.lvwEvent.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lvwEvent.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.lvwEvent.FullRowSelect = True
        Me.lvwEvent.HideSelection = False
        Me.lvwEvent.MultiSelect = False
        Me.lvwEvent.Name = "lvwEvent"
        Me.lvwEvent.SmallImageList = Me.ImgLst
        Me.lvwEvent.TabIndex = 0
        Me.lvwEvent.View = System.Windows.Forms.View.Details
        Me.colTipo.Text = "Tipo"
        Me.colTipo.Width = 100
        Me.colData.Text = "Data"
        Me.colData.Width = 80
        Me.colOra.Text = "Ora"
        Me.colOra.Width = 50
        Me.colOrigine.Text = "Origine"
        Me.colOrigine.Width = 120
        Me.colCategoria.Text = "Categoria"
        Me.colCategoria.Width = 70
        Me.colEvento.Text = "Evento"
        Me.colEvento.Width = 60
        Me.colUtente.Text = "Utente"
        Me.colUtente.Width = 90
        Me.colComputer.Text = "Computer"
        Me.colComputer.Width = 100
        '
        'ImgLst (segnaposto vuoti: Information, Error, Warning)
        '
        Me.ImgLst.ColorDepth = System.Windows.Forms.ColorDepth.Depth24Bit
        Me.ImgLst.ImageSize = New System.Drawing.Size(16, 16)
        Me.ImgLst.Images.Add("Information", New System.Drawing.Bitmap(16, 16))
        Me.ImgLst.Images.Add("Error", New System.Drawing.Bitmap(16, 16))
        Me.ImgLst.Images.Add("Warning", New System.Drawing.Bitmap(16, 16))
        '
        'FrmMain
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 14)
        Me.ClientSize = New System.Drawing.Size(720, 400)
        Me.Controls.Add(Me.lvwEvent)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Menu = Me.MainMenu1
        Me.Name = "FrmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Visualizzatore eventi"
        Me.ResumeLayout(False)

    End Sub

End Class
