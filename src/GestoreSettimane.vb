''' <summary>
''' Week calendar. A week runs from Sunday to Saturday and weeks are numbered within a year: week 1
''' is the week that holds 1 January, and the last days of December that share a week with the next
''' 1 January belong to week 1 of the next year, so ids run from 1 to 53. A month argument is read
''' as year = its first 4 characters and month = its last 2, so "201403" and "2014-03" both work.
''' A week belongs to a month when at least one of its days is in that month; for a December month,
''' week 1 is the week of the next 1 January. Dates given as strings are read with CDate.
''' </summary>
Public Class GestoreSettimane

    ' domenica della settimana che contiene il giorno
    Private Function Domenica(giorno As Date) As Date
        Return giorno.AddDays(1 - Weekday(giorno, FirstDayOfWeek.Sunday))
    End Function

    ' primo giorno del mese (aaaamm oppure aaaa-mm)
    Private Function PrimoGiorno(annoMese As String) As Date
        Return New Date(Left(annoMese, 4), Right(annoMese, 2), 1)
    End Function

    ' domenica della settimana letta nel mese: a dicembre la settimana 1 e' quella del 1 gennaio successivo
    Private Function InizioSettimana(idSettimana As Integer, annoMese As String) As Date
        Dim anno As Integer = Left(annoMese, 4)
        If idSettimana = 1 AndAlso CInt(Right(annoMese, 2)) = 12 Then anno += 1
        Return Domenica(New Date(anno, 1, 1)).AddDays(7 * (idSettimana - 1))
    End Function

    Private Function IdSettimana(giorno As Date) As Integer
        Dim inizio As Date = Domenica(giorno)
        ' la settimana che contiene il 1 gennaio successivo e' la settimana 1
        If inizio.AddDays(6).Year > giorno.Year Then Return 1
        Return DateDiff(DateInterval.Day, Domenica(New Date(giorno.Year, 1, 1)), inizio) \ 7 + 1
    End Function

    Public Function GetIdSettimanabyGG(giorno As Integer, annoMese As String) As Integer
        Return IdSettimana(PrimoGiorno(annoMese).AddDays(giorno - 1))
    End Function

    ' torna domenica e sabato della settimana nel formato gg/mm/aaaa-gg/mm/aaaa
    Public Function InizioFineSettimana(idSettimana As Integer, anno As String, Optional mese As Integer = 0) As String
        Dim inizio As Date = InizioSettimana(idSettimana, anno & Format(mese, "00"))
        Return Format(inizio, "dd/MM/yyyy") & "-" & Format(inizio.AddDays(6), "dd/MM/yyyy")
    End Function

    Public Function SettimanaMese(idSettimana As Integer, annoMese As String) As Boolean
        Dim inizio As Date = InizioSettimana(idSettimana, annoMese)
        Dim primo As Date = PrimoGiorno(annoMese)
        Return inizio.AddDays(6) >= primo AndAlso inizio < primo.AddMonths(1)
    End Function

    ' il sabato della settimana non precede il giorno di assunzione
    Public Function SettimanaMeseConAss(idSettimana As Integer, annoMese As String, giornoAssunzione As Integer) As Boolean
        Return SettimanaMese(idSettimana, annoMese) AndAlso _
               InizioSettimana(idSettimana, annoMese).AddDays(6) >= PrimoGiorno(annoMese).AddDays(giornoAssunzione - 1)
    End Function

    ' la domenica della settimana non segue il giorno di cessazione
    Public Function SettimanaMeseConCess(idSettimana As Integer, annoMese As String, giornoCessazione As Integer) As Boolean
        Return SettimanaMese(idSettimana, annoMese) AndAlso _
               InizioSettimana(idSettimana, annoMese) <= PrimoGiorno(annoMese).AddDays(giornoCessazione - 1)
    End Function

    Public Function SettimanaMeseConAssCess(idSettimana As Integer, annoMese As String, giornoAssunzione As Integer, giornoCessazione As Integer) As Boolean
        Return SettimanaMeseConAss(idSettimana, annoMese, giornoAssunzione) AndAlso SettimanaMeseConCess(idSettimana, annoMese, giornoCessazione)
    End Function

    ' il sabato della settimana non precede l'inizio della commessa
    Public Function SettimanaLavoratoriDomicilio(idSettimana As Integer, inizioCommessa As String, annoMese As String) As Boolean
        Return SettimanaMese(idSettimana, annoMese) AndAlso InizioSettimana(idSettimana, annoMese).AddDays(6) >= CDate(inizioCommessa)
    End Function

    Public Function SettimaneDelMese(annoMese As String) As Array
        Dim settimane As New List(Of Integer)
        Dim primo As Date = PrimoGiorno(annoMese)
        Dim giorno As Date = Domenica(primo)
        Do While giorno < primo.AddMonths(1)
            settimane.Add(IdSettimana(giorno))
            giorno = giorno.AddDays(7)
        Loop
        Return settimane.ToArray()
    End Function

    Public Function QuanteSettimaneMese(annoMese As String) As Integer
        Return SettimaneDelMese(annoMese).Length
    End Function

    ' settimane distinte dal primo giorno del mese dal all'ultimo giorno del mese al
    Public Function QuanteSettimane(dal As String, al As String) As Integer
        Return DateDiff(DateInterval.Day, Domenica(PrimoGiorno(dal)), Domenica(PrimoGiorno(al).AddMonths(1).AddDays(-1))) \ 7 + 1
    End Function

    ' giorni da dal ad al, estremi compresi
    Public Function QuantiGiorni(dal As String, al As String) As Integer
        Return DateDiff(DateInterval.Day, CDate(dal), CDate(al)) + 1
    End Function

End Class
