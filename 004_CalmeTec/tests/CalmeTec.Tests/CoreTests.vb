Imports System.Globalization
Imports System.Threading
Imports CalmeTec
Imports CalmeTec.NetRegStg
Imports Microsoft.Win32

''' <summary>
''' The file tests each build their own temporary folder and settings file. The registry test writes
''' under HKLM, so it needs rights to do so.
''' </summary>
Public Class CoreTests
    <Fact>
    Sub WriteLog_appends_the_routine_event_and_error_to_the_named_file()
        Dim d As String = NewDir()
        ' FilenameWithNow set to False keeps a fixed name built from LogApplicationName, "Prova -
        ' Log.txt", so the test can find the file and check that it is appended to.
        Dim f As String = Settings(d, "LogSettings", "<Active>True</Active><LogPath>" & d & "</LogPath><LogApplicationName>Prova</LogApplicationName><FilenameWithNow>False</FilenameWithNow>")
        File.WriteAllText(Path.Combine(d, "Prova - Log.txt"), "prima" & vbCrLf)
        Dim clLog As New Log(f)
        Assert.Equal(0, clLog.WriteLog("Load", "Start"))
        Assert.Equal(0, clLog.WriteLog("", "", "Disco pieno"))
        Dim lines() As String = File.ReadAllLines(Path.Combine(d, "Prova - Log.txt"))
        Assert.Equal("prima", lines(0))
        ' Two lines that are not checked come between the existing line and the start marker. The
        ' event line and the error line then follow.
        Assert.EndsWith(" --->  Avvio Log", lines(3))
        Assert.EndsWith(" - Nome Routine: Load -  - Evento : Start - ", lines(4))
        Assert.EndsWith(" - Errore : Disco pieno", lines(5))
        ' Each entry begins with the current date in the culture's default format, followed by a
        ' space.
        Assert.StartsWith(Now.Date.ToString & " ", lines(4))
    End Sub

    <Fact>
    Sub WriteLog_without_a_name_writes_Log_txt()
        Dim d As String = NewDir()
        ' There is no settings file, and LogPath names a folder that does not yet exist. The test
        ' expects the folder to be created and the file to be named Log.txt.
        Dim clLog As New Log With {.LogPath = Path.Combine(d, "sub")}
        Assert.Equal(0, clLog.WriteLog("R"))
        Assert.True(File.Exists(Path.Combine(d, "sub", "Log.txt")))
    End Sub

    <Fact>
    Sub SetXMLTagValue_then_GetXMLTagValue_on_a_settings_file()
        Dim f As String = Settings(NewDir(), "Mail", "<Server id=""1"">old</Server><Port>25</Port>")
        Assert.Equal("old", XMLSettings.GetXMLTagValue("Server", "Mail", f))
        XMLSettings.SetXMLTagValue("Server", "Mail", "smtp.local", f)
        ' Setting a tag that does not exist neither throws nor changes the file. Reading that tag,
        ' checked below, throws NullReferenceException.
        XMLSettings.SetXMLTagValue("Missing", "Mail", "x", f)
        Assert.Equal("smtp.local", XMLSettings.GetXMLTagValue("Server", "Mail", f))
        Assert.Equal("25", XMLSettings.GetXMLTagValue("Port", "Mail", f))
        ' The attribute on the element survives the rewrite, so only the element's text is
        ' replaced.
        Assert.Contains("<Server id=""1"">smtp.local</Server>", File.ReadAllText(f))
        Assert.Throws(Of NullReferenceException)(Function() XMLSettings.GetXMLTagValue("Missing", "Mail", f))
    End Sub

    <Fact>
    Sub registry_keys_are_written_and_read_under_HKLM_SOFTWARE_Company_Product()
        ' The subkey is created beforehand, because writing to a product key that does not exist
        ' throws, as the last assertion shows.
        Registry.LocalMachine.CreateSubKey("SOFTWARE\CalmeTecProva\Prodotto\Opzioni").Close()
        Dim clReg As New cRegStg
        ' An empty section string addresses the product key itself.
        clReg.SetRegKey("CalmeTecProva", "Prodotto", "", "DBName", "club")
        clReg.SetRegKey("CalmeTecProva", "Prodotto", "Opzioni", "Tema", "Blu")
        Assert.Equal("club", clReg.GetRegKey("CalmeTecProva", "Prodotto", "", "DBName"))
        Assert.Equal("Blu", clReg.GetRegKey("CalmeTecProva", "Prodotto", "Opzioni", "Tema"))
        ' A value that does not exist reads back as an empty string.
        Assert.Equal("", clReg.GetRegKey("CalmeTecProva", "Prodotto", "Opzioni", "Nessuno"))
        Dim all As Collection = clReg.GetAllRegKey("CalmeTecProva", "Prodotto")
        Assert.Equal("club", all("DBName"))
        Assert.Throws(Of NullReferenceException)(Sub() clReg.SetRegKey("CalmeTecProva", "Assente", "", "k", "v"))
    End Sub

    <Fact>
    Sub UTF8_Encode_gives_one_char_per_byte_and_Decode_reverses_it()
        Assert.Equal("Ciao", UTF8.Encode("Ciao"))
        ' "é" takes two UTF-8 bytes, and each byte becomes one character, so the two-letter word
        ' encodes to three characters.
        Assert.Equal(3, UTF8.Encode("né").Length)
        Assert.Equal("né", UTF8.Decode(UTF8.Encode("né")))
        Assert.Equal("", UTF8.Decode(""))
    End Sub

    <Fact>
    Sub Crypto_round_trip_and_a_DBPasswordC_setting_is_decrypted()
        Dim secret As String = Crypto.Encrypt("pàssword")
        Assert.NotEqual("pàssword", secret)
        Assert.Equal("pàssword", Crypto.Decrypt(secret))
        ' Both a plain password and an encrypted one are present, and the connection is expected
        ' to use the decrypted DBPasswordC value.
        Dim f As String = Settings(NewDir(), "DBSettings", "<DBServer>h</DBServer><DBName>n</DBName><DBPassword>chiaro</DBPassword><DBPasswordC>" & secret & "</DBPasswordC>")
        Dim cn As New MySQLConnection(f)
        Assert.Equal("pàssword", cn.Password)
    End Sub

    <Fact>
    Sub DBFunctions_on_known_inputs()
        Dim old As CultureInfo = Thread.CurrentThread.CurrentCulture
        ' Fixing it-IT sets the date order and the decimal comma that the expected strings rely
        ' on. The Finally block restores the old culture.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("it-IT")
        Try
            ' The direction depends on the input's shape. A slashed date becomes yyyyMMdd, eight
            ' digits become dd/MM/yyyy and six digits become dd/MM/yy. An empty mask or unparsable
            ' text gives "".
            Assert.Equal("20210305", DBFunctions.FormatData("5/3/2021"))
            Assert.Equal("05/03/2021", DBFunctions.FormatData("20210305"))
            Assert.Equal("05/03/21", DBFunctions.FormatData("210305"))
            Assert.Equal("", DBFunctions.FormatData("/  /"))
            Assert.Equal("", DBFunctions.FormatData("xx/"))
            ' Under it-IT, 3.5 with two decimals gives "3,50". With 2 as the third argument, "12"
            ' comes back as "1200".
            Assert.Equal("3,50", DBFunctions.FormatNumber("3.5", 2, 0))
            Assert.Equal("1200", DBFunctions.FormatNumber("12", 0, 2))
            ' Age counts whole years. A birthday on 31 December has not yet been reached on any
            ' other day of the year, so it gives 29, which is why that case is guarded. Unparsable
            ' text gives 0, and an ISO date is also accepted.
            Dim y As Integer = Today.Year - 30
            Assert.Equal(30, DBFunctions.GetEta("01/01/" & y))
            If Today < New Date(Today.Year, 12, 31) Then Assert.Equal(29, DBFunctions.GetEta("31/12/" & y))
            Assert.Equal(0, DBFunctions.GetEta("ieri"))
            Assert.Equal(29, DBFunctions.GetEta(Today.AddYears(-30).AddDays(1).ToString("yyyy-MM-dd")))
            Assert.Equal("1980-06-15 00:00:00", DBFunctions.FormatDataNuke("15/06/1980"))
            Assert.Equal("Marzo", DBFunctions.GetMonthsName(3))
            Assert.Equal("N.D.", DBFunctions.GetMonthsName(13))
            ' 1 January to 1 February 2020 is 31 days, returned as a Long.
            Assert.Equal(31L, DBFunctions.GetDateDiff("d", #1/1/2020#, #2/1/2020#))
            Assert.Equal("RSSMRA80A01H501U", DBFunctions.CalcoloCodFis("Rossi", "Mario", #1/1/1980#, "M", "H501"))
            Assert.Equal("BNCLRA85T44F205H", DBFunctions.CalcoloCodFis("Bianchi", "Laura", #12/4/1985#, "F", "F205"))
            ' This third case covers a two-letter surname and a lowercase sex letter.
            Assert.Equal("FOXGFR85T04F205C", DBFunctions.CalcoloCodFis("Fo", "Gianfranco", #12/4/1985#, "m", "F205"))
        Finally
            Thread.CurrentThread.CurrentCulture = old
        End Try
    End Sub

    <Fact>
    Sub OTP_length_and_alphabet()
        Dim a As String = OTP.GeneraOTP()
        Assert.Matches("^[0-9A-Z]{16}$", a)
        ' Two calls in a row are expected to differ.
        Assert.NotEqual(a, OTP.GeneraOTP())
        Assert.Matches("^[0-9A-Z]{8}$", OTP.GeneraOTPWithLenght(8))
        Assert.Equal("", OTP.GeneraOTPWithLenght(0))
    End Sub

    <Fact>
    Sub WriteXMLDateField_rewrites_only_the_watched_element()
        Dim sw As New StringWriter
        ' Only elements named "Nascita" are watched. A parsable date-time is rewritten as
        ' day/month/year without the time, while other elements and non-date text pass through
        ' unchanged.
        Dim w As New WriteXMLDateField(sw, "Nascita")
        w.WriteStartElement("Socio")
        w.WriteElementString("Nascita", "2021-03-05T10:00:00")
        w.WriteElementString("Iscrizione", "2021-03-05")
        w.WriteElementString("Nascita", "non una data")
        w.WriteEndElement()
        w.Flush()
        Assert.Equal("<Socio><Nascita>05/03/2021</Nascita><Iscrizione>2021-03-05</Iscrizione><Nascita>non una data</Nascita></Socio>", sw.ToString())
    End Sub
End Class
