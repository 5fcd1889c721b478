Imports Xunit

Public Class SettimaneTests
    ''' <summary>
    ''' xUnit builds a new class instance for each test, so every test gets its own FenviRio object.
    ''' </summary>
    Private ReadOnly fr As New FenviRio

    Public Sub New()
        ' Must run before any FenviRio call; Tabelle.Cartella is written once, on first use of the
        ' module, so every test class points at the same folder.
        FenviRio.ImpostaPercorsoAlternativo(Tabelle.Cartella)
    End Sub

    <Fact>
    Public Sub SettimanaDelGiorno()
        ' 15 March 2014 is a Saturday, the last day of the Sunday-to-Saturday week 11 that
        ' InizioFineSettimana reports as 09/03/2014-15/03/2014.
        Assert.Equal(11, fr.GetSettimanabyGiorno("20140315"))
        Assert.Equal(11, fr.GetSettimanabyGiornoNew("20140315"))
    End Sub

    <Fact>
    Public Sub SettimaneConRichiesteConcorrenti()
        ' le cache condivise riempite da piu' thread insieme tornano quanto calcolato senza cache
        Dim giorni As String() = Enumerable.Range(0, 5000).Select(Function(i) New Date(2000, 1, 1).AddDays(i).ToString("yyyyMMdd")).ToArray()
        Dim settimane(giorni.Length - 1) As Integer
        ' Each iteration writes only its own array slot, so no lock is needed while the New
        ' variant runs on many threads at once; the plain method, called sequentially below, is
        ' the reference.
        Threading.Tasks.Parallel.For(0, giorni.Length, Sub(i) settimane(i) = fr.GetSettimanabyGiornoNew(giorni(i)))
        Assert.Equal(giorni.Select(Function(g) fr.GetSettimanabyGiorno(g)), settimane)
        Dim mesi As String() = giorni.Select(Function(g) Left(g, 6)).Distinct().ToArray()
        ' 53 slots per month: slot i asks for week i Mod 53 + 1 of month mesi(i \ 53), so slot 54
        ' is week 2 of the second month.
        Dim nelMese(mesi.Length * 53 - 1) As Boolean
        Threading.Tasks.Parallel.For(0, nelMese.Length, Sub(i) nelMese(i) = fr.SettimanaMeseNew(i Mod 53 + 1, mesi(i \ 53)))
        Assert.Equal(Enumerable.Range(0, nelMese.Length).Select(Function(i) fr.SettimanaMese(i Mod 53 + 1, mesi(i \ 53))), nelMese)
    End Sub

    <Fact>
    Public Sub SettimanaTraDicembreEGennaio()
        Assert.Equal(52, fr.GetSettimanabyGiorno("20141227"))
        ' Sunday 28 December 2014 opens week 1, the week holding 1 January 2015, while Saturday 27
        ' December closes week 52.
        Assert.Equal(1, fr.GetSettimanabyGiorno("20141228"))
        Assert.Equal(1, fr.GetSettimanabyGiornoNew("20141228"))
        Assert.Equal(1, fr.GetSettimanabyGiorno("20140101"))
    End Sub

    <Fact>
    Public Sub InizioFineSettimana()
        Assert.Equal("09/03/2014-15/03/2014", fr.InizioFineSettimana(11, "2014"))
    End Sub

    <Fact>
    Public Sub InizioFineSettimanaUnoLettaADicembre()
        ' Without the third argument week 1 is the one holding 1 January; with 12 it is the week 1
        ' that starts in December of that year.
        Assert.Equal("29/12/2013-04/01/2014", fr.InizioFineSettimana(1, "2014"))
        Assert.Equal("28/12/2014-03/01/2015", fr.InizioFineSettimana(1, "2014", 12))
    End Sub

    <Fact>
    Public Sub SettimanaDelMese()
        ' Week 9 of 2014 runs 23 February to 1 March, so it touches March; week 52 (21-27
        ' December) never reaches January 2015.
        Assert.True(fr.SettimanaMese(9, "201403"))
        Assert.True(fr.SettimanaMeseNew(9, "201403"))
        Assert.False(fr.SettimanaMese(52, "201501"))
        Assert.False(fr.SettimanaMeseNew(52, "201501"))
    End Sub

    <Fact>
    Public Sub SettimanaUnoAppartieneADicembre()
        Assert.True(fr.SettimanaMese(1, "201412"))
        ' Week 1 (28/12/2014-03/01/2015) touches both months; the month is accepted as yyyyMM and
        ' as yyyy-MM.
        Assert.True(fr.SettimanaMese(1, "2015-01"))
    End Sub

    <Fact>
    Public Sub SettimanaConAssunzioneECessazione()
        ' Hire on day 3: week 9 ends 1 March, before it, while week 10 (2-8 March) holds it;
        ' cessation on day 29 keeps week 13 (23-29 March) and drops week 14, which starts 30
        ' March.
        Assert.False(fr.SettimanaMeseConAss(9, "201403", 3))
        Assert.True(fr.SettimanaMeseConAss(10, "201403", 3))
        Assert.True(fr.SettimanaMeseConCess(13, "201403", 29))
        Assert.False(fr.SettimanaMeseConCess(14, "201403", 29))
        Assert.True(fr.SettimanaMeseConAssCess(10, "201403", 3, 29))
        Assert.False(fr.SettimanaMeseConAssCess(14, "201403", 3, 29))
    End Sub

    <Fact>
    Public Sub SettimanaLavoratoreADomicilio()
        Assert.True(fr.SettimanaLavDomicilio(10, "2014-03-05", "201403"))
        Assert.False(fr.SettimanaLavDomicilio(9, "2014-03-05", "201403"))
    End Sub

    <Fact>
    Public Sub SettimaneDelMese()
        ' March 2014 spans week 9 (from 23 February) to week 14 (to 5 April); February 2015 runs
        ' exactly Sunday 1 to Saturday 28, so four weeks.
        Assert.Equal(New Integer() {49, 50, 51, 52, 1}, fr.SettimaneDelMese("2014-12"))
        Assert.Equal(New Integer() {9, 10, 11, 12, 13, 14}, fr.SettimaneDelMese("2014-03"))
        Assert.Equal(6, fr.QuanteSettimaneMese("2014-03"))
        Assert.Equal(4, fr.QuanteSettimaneMese("2015-02"))
    End Sub

    <Fact>
    Public Sub GiorniESettimaneTraDate()
        Assert.Equal(31, fr.QuantiGiorni("2014-03-01", "2014-03-31"))
        ' Weeks touching either month count once: 9-18 for March-April 2014, and 49-52 plus 1-5
        ' across the year end, where week 1 is shared.
        Assert.Equal(10, fr.QuanteSettimane("2014-03", "2014-04"))
        Assert.Equal(9, fr.QuanteSettimane("2014-12", "2015-01"))
    End Sub
End Class
