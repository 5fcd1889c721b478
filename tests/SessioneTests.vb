Imports System.IO
Imports Xunit

Public Class SessioneTests

    ''' <summary>
    ''' Runs before each test, so every test starts from the sample folder whatever an earlier test
    ''' switched to.
    ''' </summary>
    Public Sub New()
        FenviRio.ImpostaPercorsoAlternativo(Tabelle.Cartella)
    End Sub

    <Fact>
    Public Sub PercorsoAlternativoSpostaLeTabelle()
        Dim cartella As String = Path.Combine(Tabelle.Cartella, "altre")
        ' The second folder holds one position for 2015-01 and a code table with CSC 33303 only.
        Tabelle.Salva(cartella, "CarContr", <CarContr><%= Tabelle.Posizione("2015-01", "", "0") %></CarContr>)
        Tabelle.SalvaCodici(cartella, <CODICI><CSC><%= Tabelle.Elemento("33303") %></CSC></CODICI>)
        Try
            ' After switching, both the position table and the code table come from the new
            ' folder: 33303 exists and 11101 no longer does.
            FenviRio.ImpostaPercorsoAlternativo(cartella)
            Using fr As New FenviRio
                Assert.Equal("11101", fr.NodoEMensCCNew("1234567890", "2015-01")("CSC").InnerText)
                Assert.True(fr.EsisteCSC("33303"))
                Assert.False(fr.EsisteCSC("11101"))
            End Using
        Finally
            FenviRio.ImpostaPercorsoAlternativo(Tabelle.Cartella)
        End Try
    End Sub

    <Fact>
    Public Sub SenzaPercorsoLeTabelleSonoNellaCartellaDellApplicazione()
        Try
            ' nella cartella dell'applicazione non ci sono tabelle: Codici.xml mancante e' un errore
            Assert.ThrowsAny(Of IOException)(Sub() FenviRio.ImpostaPercorsoAlternativo(Nothing))
            Using fr As New FenviRio
                Assert.False(fr.NodoCC("1234567890", "2014-03").HasChildNodes)
            End Using
        Finally
            FenviRio.ImpostaPercorsoAlternativo(Tabelle.Cartella)
        End Try
    End Sub

    <Fact>
    Public Sub ProfiloConUnaRigaPerMetodo()
        Dim file As String = Path.GetTempFileName()
        CodeProfiler.FileName = file
        CodeProfiler.Prof_Start()
        Using fr As New FenviRio
            ' SettimaneDelMese is called twice and must appear as one line with count 2.
            fr.SettimaneDelMese("2014-12")
            fr.SettimaneDelMese("2014-03")
            fr.AnnoMese("2014-03")
        End Using
        ' Ricorsivo(2) opens three nested calls. Each start must be matched by its end so that no
        ' pending start, marked with "|", is left in the report.
        Ricorsivo(2)
        ' Prof_End returns the name of the report file it wrote.
        Assert.Equal(file, CodeProfiler.Prof_End())
        Dim righe As String() = IO.File.ReadAllLines(file)
        ' One line per method name: SettimaneDelMese, AnnoMese and Ricorsivo.
        Assert.Equal(3, righe.Length)
        Assert.Contains(righe, Function(r) r.StartsWith("SettimaneDelMese;2;", StringComparison.OrdinalIgnoreCase))
        Assert.Contains(righe, Function(r) r.StartsWith("AnnoMese;1;", StringComparison.OrdinalIgnoreCase))
        ' ogni chiamata ricorsiva e' contata e nessun avvio resta in sospeso
        Assert.Contains(righe, Function(r) r.StartsWith("Ricorsivo;3;", StringComparison.OrdinalIgnoreCase) AndAlso Not r.Contains("|"))
    End Sub

    Private Sub Ricorsivo(livello As Integer)
        CodeProfiler.Prof_StartMethod()
        If livello > 0 Then Ricorsivo(livello - 1)
        CodeProfiler.Prof_EndMethod("")
    End Sub

    <Fact>
    Public Sub DisposeRilasciaSoloIGestori()
        Dim fr As New FenviRio
        fr.Dispose()
        ' After Dispose, the week calendar is gone and SettimaneDelMese throws. NodoCC still
        ' answers, so Dispose releases only the managers.
        Assert.Throws(Of NullReferenceException)(Function() fr.SettimaneDelMese("2014-12"))
        Assert.Equal("11101", fr.NodoCC("1234567890", "2014-03")("CSC").InnerText)
    End Sub
End Class
