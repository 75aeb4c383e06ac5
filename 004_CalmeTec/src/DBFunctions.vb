''' <summary>
''' Shared, stateless helpers for date and number strings, ages, Italian month names and the Italian
''' fiscal code. FormatData swaps between d/m/yyyy and compact forms: "5/3/2021" gives "20210305",
''' and "20210305" gives "05/03/2021". Any parse error yields "". FormatNumber appends Zeri zeros to
''' the text and formats with the given number of decimals, returning the input unchanged if
''' conversion fails. GetEta takes the calendar-year difference and subtracts one while this year's
''' birthday is still ahead. CalcoloCodFis joins surname and name letters, year, month letter, day
''' (plus 40 for "F") and Provincia, then appends a modulo-26 check letter.
''' </summary>
Public Class DBFunctions

    Public Shared Function FormatData(ByVal DataString As String) As String
        Try


            Dim datasplit() As String
            Dim Ris As String

            Ris = DataString
            If Trim(DataString) = "" Then Return Ris

            If DataString.Trim() = "/  /" Then Return ""

            If InStr(DataString, "/") > 0 Then
                datasplit = Split(DataString, "/")
                Ris = datasplit(2) & Format(CInt(datasplit(1)), "00") & Format(CInt(datasplit(0)), "00")
            Else
                If DataString.Length = 8 Then
                    Ris = DataString.Substring(6, 2) & "/" & DataString.Substring(4, 2) & "/" & DataString.Substring(0, 4)
                Else
                    Ris = DataString.Substring(4, 2) & "/" & DataString.Substring(2, 2) & "/" & DataString.Substring(0, 2)
                End If
            End If
            FormatData = Ris
        Catch ex As Exception
            Return ""
        End Try
    End Function


    Public Shared Function FormatNumber(ByVal Number As String, ByVal CifreDescimali As Integer, ByVal Zeri As Integer) As String

        Dim Ris As String = ""
        Dim Fmt As String = ""
        Dim Ctr As Integer
        Dim StrControl As String = ""
        Dim CtrStr As Integer = 0

        Number = Number.Replace(".", ",")
        If CifreDescimali < 0 Then CifreDescimali = CifreDescimali * -1
        If CifreDescimali > 0 Then
            For Ctr = 0 To CifreDescimali - 1
                Fmt = Fmt & "0"
            Next
            If Fmt.Trim <> "" Then Fmt = "0." & Fmt
        End If

        If CifreDescimali = 0 Then
            Number = CStr(CInt(Number))
        End If

        If Zeri > 0 Then
            For Ctr = 0 To Zeri - 1
                StrControl = StrControl & "0"
            Next
        End If
        Ris = Number & StrControl
        Try
            Ris = Format(CDbl(Ris), Fmt)
        Catch ex As Exception
            FormatNumber = Number
            Exit Function
        End Try

        FormatNumber = Ris
    End Function

    Public Shared Function GetEta(ByVal DataNascita As String) As Integer
        Dim Ritorno As Integer

        If Not IsDate(DataNascita) Then Return 0

        Ritorno = CInt(DateDiff(DateInterval.Year, CDate(DataNascita), Now()))
        Try
            If CDate(DataNascita).Date.AddYears(Ritorno) > CDate(Now().ToShortDateString) Then
                Ritorno = Ritorno - 1
            End If
        Catch ex As Exception

        End Try
        Return Ritorno
    End Function

    'Webnuke functions
    Public Shared Function FormatDataNuke(ByVal DataString As String) As String

        Try
            Dim Ris As String

            Ris = DataString
            If Trim(DataString) = "" Then Return Ris

            If Not IsDate(DataString) Then
                DataString = ""
                Return DataString
            End If

            If Not DataString.Contains("-") Then
                Ris = CDate(DataString).GetDateTimeFormats("u"c)(0).Replace("Z", "")
            Else
                Ris = CDate(DataString).ToShortDateString & " " & CDate(DataString).ToShortTimeString
            End If
            FormatDataNuke = Ris
        Catch ex As Exception
            Return ""
        End Try
        Return FormatDataNuke
    End Function

    Public Shared Function GetMonthsName(ByVal Month As Integer) As String
        Select Case Month
            Case 1
                Return "Gennaio"
            Case 2
                Return "Febbraio"
            Case 3
                Return "Marzo"
            Case 4
                Return "Aprile"
            Case 5
                Return "Maggio"
            Case 6
                Return "Giugno"
            Case 7
                Return "Luglio"
            Case 8
                Return "Agosto"
            Case 9
                Return "Settembre"
            Case 10
                Return "Ottobre"
            Case 11
                Return "Novembre"
            Case 12
                Return "Dicembre"
            Case Else
                Return "N.D."
        End Select
    End Function
    Public Shared Function GetDateDiff(ByVal Interval As String, ByVal Data1 As Date, ByVal Data2 As Date) As Long
        Dim Ris As Long
        Ris = DateDiff(Interval, Data1, Data2)
        Return Ris
    End Function

    Public Shared Function CalcoloCodFis(ByVal Cognome As String, ByVal Nome As String, ByVal DataNascita As Date, ByVal Sesso As String, ByVal Provincia As String) As String

        Dim N As Integer, CTR As Long
        Dim Spoglio As String
        Dim TMP As String
        Dim Codice As Long
        Dim ChiaveFinale As String = ""


        'Gestione cognome
        'Prima ci spoglio le vocali
        'Prime tre consonanti, altrimenti prime 2 cons. + prima vocale, alt. prima vocale +X se ne trova meno di 2 cons. e meno di un vocale... ERRORE!
        Cognome = StrConv(Cognome, VbStrConv.Uppercase)
        Spoglio = ""
        TMP = ""
        For N = 1 To Len(Cognome)
            If InStr("AEIOU", Mid(Cognome, N, 1)) <> 0 Then
                Spoglio = Spoglio & Mid(Cognome, N, 1)
            ElseIf InStr("BCDFGHJKLMNPQRSTVWXYZ", Mid(Cognome, N, 1)) <> 0 Then
                TMP = TMP & Mid(Cognome, N, 1)
            End If
            If Len(TMP) = 3 Then Exit For
        Next N
        If Len(TMP) < 3 Then
            TMP = TMP & Left(Spoglio, 3 - Len(TMP))
        End If
        If Len(TMP) < 3 Then
            TMP = (TMP & "XXX").Substring(0, 3)
        End If
        ChiaveFinale = TMP

        'Gestione nome
        'Prima ci spoglio le vocali
        'Prime tre consonanti, altrimenti prime 2 cons. + prima vocale, alt. prima vocale +X se ne trova meno di 2 cons. e meno di un vocale... ERRORE!
        Nome = StrConv(Nome, VbStrConv.Uppercase)
        Spoglio = ""
        TMP = ""
        For N = 1 To Len(Nome)
            If InStr("AEIOU", Mid(Nome, N, 1)) <> 0 Then
                Spoglio = Spoglio & Mid(Nome, N, 1)
            ElseIf InStr("BCDFGHJKLMNPQRSTVWXYZ", Mid(Nome, N, 1)) <> 0 Then
                TMP = TMP & Mid(Nome, N, 1)
            End If
        Next N
        If Len(TMP) >= 4 Then
            TMP = Left(TMP, 1) & Mid(TMP, 3, 2)
        ElseIf Len(TMP) = 3 Then
        Else
            TMP = Left(TMP & Spoglio, 3)
            If Len(TMP) < 3 Then
                TMP = Left(TMP & "XXX", 3)
            End If
        End If
        ChiaveFinale = ChiaveFinale & TMP

        'Gestione della data di nascita e genere    yymdd    Y=anno(2 cifre), m=mese(lettera), d=+40 se femmina giorno, 0+giorno se maschio
        ChiaveFinale = ChiaveFinale & Right(Format(Year(DataNascita), "0000"), 2)
        ChiaveFinale = ChiaveFinale & Mid("ABCDEHLMPRST", Month(DataNascita), 1)
        If UCase(Sesso) = "F" Then
            ChiaveFinale = ChiaveFinale & Format(DataNascita.Day + 40, "00")
        Else
            ChiaveFinale = ChiaveFinale & Format(DataNascita.Day, "00")
        End If
        ChiaveFinale = ChiaveFinale & Provincia

        'Calcoliamo la cifra di controllo !!!FINALMENTE!!!
        Codice = 0
        N = 1
        Do
            CTR = InStr("B1A0KKPPLLC2QQD3RRE4VVOOSSF5TTG6UUH7MMI8NNJ9WWZZYYXX", Mid(ChiaveFinale, N, 1))
            Codice = CLng(Codice + ((CTR - 1) And 32766) / 2)
            N = N + 1
            If N > 15 Then Exit Do
            CTR = InStr("A0B1C2D3E4F5G6H7I8J9KKLLMMNNOOPPQQRRSSTTUUVVWWXXYYZZ", Mid(ChiaveFinale, N, 1))
            Codice = CLng(Codice + ((CTR - 1) And 32766) / 2)
            N = N + 1
        Loop
        Codice = Codice Mod 26
        ChiaveFinale = ChiaveFinale & Mid("ABCDEFGHIJKLMNOPQRSTUVWXYZ", CInt(Codice + 1), 1)


        CalcoloCodFis = ChiaveFinale
    End Function

End Class
