' Provides a set of small helpers: a text-file logger configured from an XML settings file, read
' and write access to values under HKEY_LOCAL_MACHINE\SoftWare\<Company>\<Product>, lookup and
' update of single elements in the same XML settings file, a byte-per-character UTF-8 conversion,
' and an SMTP mail sender. When no settings path is passed, Log and XMLSettings both look for
' ApplicationSettings.xml in the folder that holds this assembly, and they expect its root element
' to be ApplicationSettings. Log is used in the order LoadLogSettings, CreateLog, WriteLog, and
' each later step runs the earlier one itself while its state is still empty. Mail is filled
' through its properties and then sent with a single EmailSend call.
Imports System.Xml
Imports System.Management

Public Enum AnchorPosition
    Top
    Bottom
    Middle
    Left
    Right
End Enum


''' <summary>
''' Keeps one open StreamWriter in LogFile; CreateLog sets it and every later WriteLog call on the
''' same instance reuses it.
''' </summary>
Public Class Log
    'Objects variables and properties
    Dim LogFile As System.IO.StreamWriter

    Private m_Active As Boolean
    Public Property Active() As Boolean
        Get
            Return m_Active
        End Get
        Set(ByVal Value As Boolean)
            m_Active = Value
        End Set
    End Property

    Private m_LogPath As String
    Public Property LogPath() As String
        Get
            Return m_LogPath
        End Get
        Set(ByVal Value As String)
            m_LogPath = Value
        End Set
    End Property

    Private m_LogApplicationName As String
    Public Property LogApplicationName() As String
        Get
            Return m_LogApplicationName
        End Get
        Set(ByVal Value As String)
            m_LogApplicationName = Value
        End Set
    End Property


    Private m_FilenameWithNow As Boolean
    Public Property FilenameWithNow() As Boolean
        Get
            Return m_FilenameWithNow
        End Get
        Set(ByVal Value As Boolean)
            m_FilenameWithNow = Value
        End Set
    End Property

    ''' <summary>
    ''' With a path, the settings are read at once; with none, nothing is loaded until CreateLog
    ''' finds LogPath empty.
    ''' </summary>
    Public Sub New(Optional ByVal SettingsFile As String = "")
        If SettingsFile <> "" Then
            LoadLogSettings(SettingsFile)
        End If
    End Sub

    ''' <summary>
    ''' Load and parse errors are not caught here, so they reach the caller as exceptions.
    ''' </summary>
    Public Function LoadLogSettings(Optional ByVal SettingsFile As String = "") As Boolean
        Dim XMLSettingsFile As String
        Dim clXMLFileInfo As System.IO.FileInfo
        Dim clNode As XmlNode
        Dim clXMLDoc As New System.Xml.XmlDocument
        LoadLogSettings = False

        If SettingsFile = "" Then
            'Effettua il caricamento delle impostazioni da file .xml
            XMLSettingsFile = Replace(Replace(UCase(System.Reflection.Assembly.GetAssembly(System.Type.GetType(Me.ToString)).CodeBase), UCase("File:///"), ""), "/", "\")
            XMLSettingsFile = Replace(XMLSettingsFile, System.IO.Path.GetFileName(XMLSettingsFile), "")
            clXMLFileInfo = New System.IO.FileInfo(XMLSettingsFile & "ApplicationSettings.xml")
        Else
            clXMLFileInfo = New System.IO.FileInfo(SettingsFile)
        End If

        ' With no resolver, DTDs and other external references in the file are not fetched.
        clXMLDoc.XmlResolver = Nothing
        clXMLDoc.Load(clXMLFileInfo.FullName)
        ' Child elements of ApplicationSettings/LogSettings are matched by name without regard to
        ' case; unknown names are ignored, and absent ones leave their property unchanged.
        For Each clNode In clXMLDoc.Item("ApplicationSettings").Item("LogSettings")
            Select Case UCase(clNode.Name)
                ' InnerText is converted implicitly, so Active and FilenameWithNow need text such
                ' as True or False; other text throws InvalidCastException.
                Case "ACTIVE" : Active = clNode.InnerText
                Case "LOGPATH" : LogPath = clNode.InnerText
                Case "LOGAPPLICATIONNAME" : LogApplicationName = clNode.InnerText
                Case "FILENAMEWITHNOW" : FilenameWithNow = clNode.InnerText
            End Select
        Next

        LoadLogSettings = True
        clXMLDoc = Nothing
        clXMLFileInfo = Nothing

        Exit Function
    End Function

    Public Function CreateLog() As System.IO.StreamWriter
        'First of all I'll try to load log settings
        Dim PathFile As String = ""
        Dim SFile As System.IO.StreamWriter

        ' Settings are loaded from the default file only when LogPath is still empty, so a LogPath
        ' set by hand or by the constructor is kept.
        If LogPath = "" Then
            If LoadLogSettings() = False Then
                Return Nothing
            End If
        End If

        'We need to create file
        'I create path
        If System.IO.Directory.Exists(LogPath) = False Then System.IO.Directory.CreateDirectory(LogPath)


        If LogApplicationName <> "" Then
            ' With LogPath C:\Logs and LogApplicationName Shop this gives C:\Logs\Shop - Log, and
            ' .txt is added below.
            PathFile = LogPath & "\" & LogApplicationName & " - Log"
        Else
            PathFile = LogPath & "\Log"
        End If

        If FilenameWithNow = True Then
            ' Slashes in the culture-formatted date and colons in the short time become dots,
            ' since a file name may contain neither; the stamp changes each minute, so runs
            ' started in different minutes write to different files.
            PathFile = PathFile & " - " & Replace(CStr(Date.Today), "/", ".") & " " & Replace(Now.ToShortTimeString, ":", ".")
        End If

        PathFile = PathFile & ".txt"

        ' An existing file is appended to, so runs that build the same name share one file.
        If System.IO.File.Exists(PathFile) = False Then
            SFile = New System.IO.StreamWriter(PathFile)
        Else
            SFile = New System.IO.StreamWriter(PathFile, True)
        End If
        ' AutoFlush pushes every line to disk as it is written, with no explicit Flush needed.
        SFile.AutoFlush = True

        ' A blank line, a separator and a start line mark where this session begins in the file;
        ' write errors here are ignored.
        Try
            SFile.WriteLine()
            SFile.WriteLine("    -------------------")
            SFile.WriteLine(CStr(Now) & " --->  Avvio Log")
        Catch ex As Exception
        End Try

        LogFile = SFile
        ' Lets pending window messages run before control returns to the caller.
        System.Windows.Forms.Application.DoEvents()

        Return SFile

    End Function

    ''' <summary>
    ''' Returns 0 on success, or the Err.Number of any exception raised while building or writing
    ''' the line.
    ''' </summary>
    Public Function WriteLog(Optional ByVal RoutineName As String = "", _
    Optional ByVal EventDescription As String = "", Optional ByVal ErrorDescription As String = "") As Integer
        Dim LRiga As String = ""

        Try
            WriteLog = 0
            If LogFile Is Nothing Then
                If CreateLog() Is Nothing Then
                    WriteLog = -1
                End If
            End If
            ' Each part is added only when its argument is non-empty; with RoutineName R and
            ' EventDescription E the line reads "<date> <time> - Nome Routine: R -  - Evento : E -
            ' ".
            LRiga = Now.Date.ToString & " " & Now.TimeOfDay.ToString
            If RoutineName <> "" Then
                LRiga = LRiga & " - Nome Routine: " & RoutineName & " - "
            End If
            If EventDescription <> "" Then
                LRiga = LRiga & " - Evento : " & EventDescription & " - "
            End If
            If ErrorDescription <> "" Then
                LRiga = LRiga & " - Errore : " & ErrorDescription
            End If
            LogFile.WriteLine(LRiga)

        Catch ex As Exception
            WriteLog = Err.Number
        End Try
    End Function
End Class

Namespace NetRegStg
''' <summary>
''' Every method opens its key under HKEY_LOCAL_MACHINE\SoftWare\&lt;Company&gt;\&lt;Product&gt; for
''' that call only and closes it before returning.
''' </summary>
Public Class cRegStg
    'Module for the internal management of the Registry
    'and the applicatives that are based on it.
    'It is a class of wrapping used to make inexpensive
    'and code automatic also highest.


    Public Function GetAllRegKey(ByVal Company As String, ByVal Product As String) As Collection
        'This function take all registry record of specific application

        Dim RegKey As Collection = New Collection
        Dim i As Int32
        Dim clReg As Microsoft.Win32.RegistryKey
        Dim RegValue() As String


        ' The key is opened read-only; if it does not exist, OpenSubKey returns Nothing and the
        ' next line throws NullReferenceException.
        clReg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SoftWare\" & Company & "\" & Product)
        RegValue = clReg.GetValueNames

        For i = 0 To RegValue.Length - 1
            ' Each value is stored with its value name as the Collection key, so callers can look
            ' values up by name.
            RegKey.Add(clReg.GetValue(RegValue(i), ""), RegValue(i))
        Next
        clReg.Close()

        GetAllRegKey = RegKey
    End Function

    Public Function GetRegKey(ByVal Company As String, ByVal Product As String, ByVal SubKey As String, ByVal KeyName As String) As String
        Dim percorso As String = Product
        Dim clReg As Microsoft.Win32.RegistryKey

        ' An empty SubKey reads directly from the Product key; otherwise SubKey may itself hold
        ' several backslash-separated levels.
        If SubKey <> "" Then percorso = percorso & "\" & SubKey
        clReg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SoftWare\" & Company & "\" & percorso)
        ' A missing value name yields the "" default instead of an error.
        GetRegKey = clReg.GetValue(KeyName, "")
        clReg.Close()
    End Function

    Public Sub SetRegKey(ByVal Company As String, ByVal Product As String, ByVal SubKey As String, ByVal KeyName As String, ByVal KeyValue As String)
        'Insert - modify registry record in choiced way

        Dim percorso As String = Product
        Dim clReg As Microsoft.Win32.RegistryKey

        If SubKey <> "" Then percorso = percorso & "\" & SubKey
        ' The key is opened writable, which under HKEY_LOCAL_MACHINE needs administrative
        ' rights. Keys are not created, so the full path must already exist.
        clReg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SoftWare\" & Company & "\" & percorso, True)
        clReg.SetValue(KeyName, KeyValue)
        clReg.Close()
    End Sub
End Class

End Namespace

Public Class XMLSettings
    ''' <summary>
    ''' Reads the text of ApplicationSettings/&lt;ParentTagName&gt;/&lt;TagName&gt;, taking the
    ''' first child element of each name; these names are case-sensitive, and any missing level
    ''' throws NullReferenceException.
    ''' </summary>
    Public Shared Function GetXMLTagValue(ByVal TagName As String, ByVal ParentTagName As String, Optional ByVal SettingsFile As String = "") As String
        Dim XMLSettingsFile As String
        Dim clXMLFileInfo As System.IO.FileInfo
        If SettingsFile = "" Then
            'Effettua il caricamento delle impostazioni da file .xml
            XMLSettingsFile = Replace(Replace(UCase(System.Reflection.Assembly.GetAssembly(System.Type.GetType("CalmeTec.XMLSettings")).CodeBase), UCase("File:///"), ""), "/", "\")
            XMLSettingsFile = Replace(XMLSettingsFile, System.IO.Path.GetFileName(XMLSettingsFile), "")
            clXMLFileInfo = New System.IO.FileInfo(XMLSettingsFile & "ApplicationSettings.xml")
        Else
            clXMLFileInfo = New System.IO.FileInfo(SettingsFile)
        End If
        Dim clNode As XmlNode
        Dim clXMLDoc As New System.Xml.XmlDocument

        Dim Ris As String

        clXMLDoc.XmlResolver = Nothing
        clXMLDoc.Load(clXMLFileInfo.FullName)
        clNode = clXMLDoc.Item("ApplicationSettings").Item(ParentTagName).Item(TagName)
        Ris = clNode.InnerText
        clXMLDoc = Nothing
        clXMLFileInfo = Nothing

        Return Ris
    End Function

    ''' <summary>
    ''' Every direct child of the parent element whose name equals TagName exactly gets Value as its
    ''' text, and the file is saved after each replacement; with no match the file is left
    ''' untouched.
    ''' </summary>
    Public Shared Sub SetXMLTagValue(ByVal TagName As String, ByVal ParentTagName As String, ByVal Value As String, Optional ByVal SettingsFile As String = "")
        Dim XMLSettingsFile As String
        Dim clXMLFileInfo As System.IO.FileInfo
        If SettingsFile = "" Then
            'Effettua il caricamento delle impostazioni da file .xml
            XMLSettingsFile = Replace(Replace(UCase(System.Reflection.Assembly.GetAssembly(System.Type.GetType("CalmeTec.XMLSettings")).CodeBase), UCase("File:///"), ""), "/", "\")
            XMLSettingsFile = Replace(XMLSettingsFile, System.IO.Path.GetFileName(XMLSettingsFile), "")
            clXMLFileInfo = New System.IO.FileInfo(XMLSettingsFile & "ApplicationSettings.xml")
        Else
            clXMLFileInfo = New System.IO.FileInfo(SettingsFile)
        End If

        Dim clXMLDoc As New System.Xml.XmlDocument
        Dim X As Integer
        Dim clOldNode As XmlNode
        Dim clNewNode As XmlNode

        clXMLDoc.XmlResolver = Nothing
        clXMLDoc.Load(clXMLFileInfo.FullName)

        For X = 0 To clXMLDoc("ApplicationSettings").Item(ParentTagName).ChildNodes.Count - 1
            If clXMLDoc("ApplicationSettings").Item(ParentTagName).ChildNodes.Item(X).Name = TagName Then
                clOldNode = clXMLDoc("ApplicationSettings").Item(ParentTagName).ChildNodes.Item(X)
                ' The clone keeps the element's name and attributes, so only its text changes when
                ' it takes the old node's place.
                clNewNode = clOldNode.Clone
                clNewNode.InnerText = Value

                clXMLDoc("ApplicationSettings").Item(ParentTagName).ReplaceChild(clNewNode, clOldNode)
                clXMLDoc.Save(clXMLFileInfo.FullName)
            End If
        Next

        clXMLDoc = Nothing
        clXMLFileInfo = Nothing
    End Sub
End Class

Public Class UTF8
    ''' <summary>
    ''' Reverses Encode: each character's code becomes one byte and the bytes are decoded as UTF-8,
    ''' so two characters holding bytes 195 and 169 turn back into é.
    ''' </summary>
    Public Shared Function Decode(ByVal strUTFString As String) As String
        Dim UTFBytes() As Byte = StringToByteArray(strUTFString)
        Dim UTFChars() As Char
        Dim i As Integer = 0
        Dim Ris As String = ""

        UTFChars = System.Text.Encoding.UTF8.GetChars(UTFBytes)
        For i = 0 To UBound(UTFChars, 1)
            Ris = Ris & UTFChars(i)
        Next

        Return Ris
    End Function

    ''' <summary>
    ''' Each UTF-8 byte becomes one character through Chr, so é (two UTF-8 bytes) comes out as two
    ''' characters and plain ASCII text is unchanged.
    ''' </summary>
    Public Shared Function Encode(ByVal strString As String) As String
        Dim UTFBytes() As Byte
        Dim i As Integer
        Dim Ris As String = ""

        UTFBytes = System.Text.Encoding.UTF8.GetBytes(strString)
        For i = 0 To UBound(UTFBytes, 1)
            Ris = Ris & Chr(UTFBytes(i))
        Next

        Return Ris
    End Function

    Private Shared Function StringToByteArray(ByVal strString As String) As Byte()
        ' The array holds one byte per character; an empty string gives a zero-length array.
        Dim StringBytes(Len(strString) - 1) As Byte
        Dim i As Integer

        For i = 0 To UBound(StringBytes, 1)
            StringBytes(i) = CByte(Asc(Mid(strString, i + 1, 1)))
        Next

        Return StringBytes
    End Function
End Class

''' <summary>
''' Holds the message settings as properties; EmailSend builds a MailMessage from them and hands it
''' to SmtpClient.
''' </summary>
Public Class Mail
    Dim clLog As New Log

    Enum EmailPriorities
        Low
        Normal
        High
    End Enum

    Private m_EmailFrom As String = ""
    Public Property EmailFrom() As String
        Get
            Return m_EmailFrom
        End Get
        Set(ByVal Value As String)
            m_EmailFrom = Value
        End Set
    End Property


    Private m_Password As String = ""
    Public Property Password() As String
        Get
            Return m_Password
        End Get
        Set(ByVal Value As String)
            m_Password = Value
        End Set
    End Property

    Private m_EmailTo As String = ""
    Public Property EmailTo() As String
        Get
            Return m_EmailTo
        End Get
        Set(ByVal Value As String)
            m_EmailTo = Value
        End Set
    End Property

    Private m_EmailCC As String = ""
    Public Property EmailCC() As String
        Get
            Return m_EmailCC
        End Get
        Set(ByVal Value As String)
            m_EmailCC = Value
        End Set
    End Property

    Private m_EmailBCC As String = ""
    Public Property EmailBCC() As String
        Get
            Return m_EmailBCC
        End Get
        Set(ByVal Value As String)
            m_EmailBCC = Value
        End Set
    End Property

    Private m_EmailSubjet As String = ""
    Public Property EmailSubjet() As String
        Get
            Return m_EmailSubjet
        End Get
        Set(ByVal Value As String)
            m_EmailSubjet = Value
        End Set
    End Property


    Private m_EmailBody As String = ""
    Public Property EmailBody() As String
        Get
            Return m_EmailBody
        End Get
        Set(ByVal Value As String)
            m_EmailBody = Value
        End Set
    End Property

    Private m_EmailPriority As EmailPriorities = EmailPriorities.Normal
    Public Property EmailPriority() As EmailPriorities
        Get
            Return m_EmailPriority
        End Get
        Set(ByVal Value As EmailPriorities)
            m_EmailPriority = Value
        End Set
    End Property

    Private m_EmailServer As String = ""
    Public Property EmailServer() As String
        Get
            Return m_EmailServer
        End Get
        Set(ByVal Value As String)
            m_EmailServer = Value
        End Set
    End Property

    Private m_EmailAttachment() As String
    Public Property EmailAttachment() As String()
        Get
            Return m_EmailAttachment
        End Get
        Set(ByVal Value As String())
            m_EmailAttachment = Value
        End Set
    End Property


    Private m_IsBodyHtml As Boolean = False
    Public Property IsBodyHtml() As Boolean
        Get
            Return m_IsBodyHtml
        End Get
        Set(ByVal Value As Boolean)
            m_IsBodyHtml = Value
        End Set
    End Property

    '190507121720
    '	Nome Applicazione	nd_InvioEmail
    '	Nome pacchetto	CalmeTec
    '	Nome Classe	Mail
    '	Data Creazione	19/05/2007 12:17:25 PM
    Public Function EmailSend(Optional ByVal UserDefaultCredentials As Boolean = True) As Integer
        Dim clMailMessage As New System.Net.Mail.MailMessage( _
        EmailFrom.Trim, EmailTo.Trim)
        Dim clAlternate As System.Net.Mail.AlternateView
        Dim clSmtp As System.Net.Mail.SmtpClient

        clMailMessage.BodyEncoding = System.Text.Encoding.GetEncoding("iso-8859-1")

        'Alternate for plain-text clients.
        Dim plainView As System.Net.Mail.AlternateView = _
        System.Net.Mail.AlternateView.CreateAlternateViewFromString( _
        EmailBody, Nothing, "text/plain")
        ' Quoted-printable keeps ASCII text readable and escapes only the other bytes.
        plainView.TransferEncoding = System.Net.Mime.TransferEncoding.QuotedPrintable
        clMailMessage.AlternateViews.Add(plainView)

        ' A second view with the same EmailBody is marked text/html; because it is added after the
        ' plain view, it is the one HTML-capable readers normally show.
        clAlternate = _
        System.Net.Mail.AlternateView.CreateAlternateViewFromString( _
        EmailBody, Nothing, "text/html")
        clAlternate.TransferEncoding = System.Net.Mime.TransferEncoding.QuotedPrintable
        clMailMessage.AlternateViews.Add(clAlternate)

        With clMailMessage
            .Subject = EmailSubjet
            .IsBodyHtml = IsBodyHtml

            ' EmailCC must hold a single address; MailAddress throws FormatException on a
            ' malformed one.
            If EmailCC <> "" Then .CC.Add(New System.Net.Mail.MailAddress(EmailCC))

            If EmailBCC <> "" Then
                Dim EmailArray() As String
                Dim i As Int32

                If EmailBCC.Contains(";") Then
                    EmailArray = Split(EmailBCC, ";")
                    For i = 0 To EmailArray.Length - 1
                        If String.Concat(EmailArray(i), "") <> "" Then .Bcc.Add(EmailArray(i))
                    Next
                Else
                    .Bcc.Add(New System.Net.Mail.MailAddress(EmailBCC))
                End If

            End If

            If Not EmailAttachment Is Nothing Then
                For i As Int32 = 0 To EmailAttachment.Length - 1
                    ' Concat with "" turns a Nothing entry into "", so null and empty paths are
                    ' skipped; every other entry is opened as a file attachment.
                    If String.Concat(EmailAttachment(i), "") <> "" Then
                        .Attachments.Add(New System.Net.Mail.Attachment(EmailAttachment(i)))
                    End If
                Next
            End If
        End With


        clSmtp = New System.Net.Mail.SmtpClient(EmailServer)
        clSmtp.UseDefaultCredentials = True
        ' Host is set again from the same field that the constructor received.
        clSmtp.Host = m_EmailServer

        ' Default Windows credentials stay in use unless the caller passes False; then EmailFrom
        ' and Password are sent with EmailServer as the credential domain, and assigning
        ' Credentials replaces the default ones.
        If UserDefaultCredentials = False Then
            clSmtp.Credentials = New System.Net.NetworkCredential( _
            EmailFrom, Password, EmailServer)

        End If

        ' Disposing the message releases the attachment streams whether or not Send succeeds; any
        ' exception from Send still propagates.
        Try
            clSmtp.Send(clMailMessage)
        Finally
            clMailMessage.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Sends with default credentials and discards the return value.
    ''' </summary>
    Public Sub EmailSendSub()
        EmailSend()
    End Sub
End Class
