Imports Xunit

Public Class ControlliTests
    Private ReadOnly fr As New FenviRio

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts with the tables reloaded
    ''' from the sample folder.
    ''' </summary>
    Public Sub New()
        FenviRio.ImpostaPercorsoAlternativo(Tabelle.Cartella)
    End Sub

    ' caratteristiche contributive come le torna NodoCC (CSC 11101)
    Private Function CC() As Xml.XmlNode
        Return fr.NodoCC("1234567890", "2014-03")
    End Function

    <Fact>
    Public Sub CompatibilitaQualificaTipoContribuzione()
        ' Changing only the second qualifier (F to P) breaks the match, so the whole pair of
        ' qualifiers decides, not the contribution type alone.
        Assert.True(fr.CompatibilitaQualTC("1", "F", "00"))
        Assert.False(fr.CompatibilitaQualTC("1", "F", "01"))
        Assert.False(fr.CompatibilitaQualTC("1", "P", "00"))
    End Sub

    <Fact>
    Public Sub IncompatibilitaQualifica3NelPeriodo()
        ' The same pair is listed in 2005-06 but not in 2014-03. The check asks for the month of
        ' the date, so a listed pair has a validity period.
        Assert.True(fr.IncompatibilitaQual3TC("D", "00", "2005-06-01"))
        Assert.False(fr.IncompatibilitaQual3TC("D", "00", "2014-03-01"))
    End Sub

    <Fact>
    Public Sub CompatibilitaTipoLavoratoreConIlCSCDelNodo()
        ' The node, its OuterXml and its InnerXml are all accepted. Only the CSC found inside them
        ' matters, as the bare <CSC> string in the last assertion shows.
        Assert.True(fr.CompatibilitaTipoLav("01", "2014-03-01", CC().OuterXml, "1", "F", "00"))
        Assert.True(fr.CompatibilitaTipoLav1("01", "01/03/2014", CC(), "1", "F", "00"))
        ' Qualifier "2" makes a key that is not in the table.
        Assert.False(fr.CompatibilitaTipoLav1("01", "2014-03-01", CC().InnerXml, "2", "F", "00"))
        Assert.False(fr.CompatibilitaTipoLav("01", "2014-03-01", "<CSC>99999</CSC>", "1", "F", "00"))
    End Sub

    <Fact>
    Public Sub CompatibilitaEventi()
        Dim strCC As String = CC().OuterXml
        Assert.True(fr.CompatibilitaMalattia(strCC, "MA1"))
        Assert.True(fr.CompatibilitaMaternita(strCC, "MB1"))
        Assert.True(fr.CompatibilitaL88(strCC, "L01"))
        Assert.True(fr.CompatibilitaCig(strCC, "1", "CIG"))
        ' MB1 is accepted as maternity above but not as sickness, so each event kind looks in its
        ' own table.
        Assert.False(fr.CompatibilitaMalattia(strCC, "MB1"))
        Assert.False(fr.CompatibilitaCig(strCC, "2", "CIG"))
        Assert.False(fr.CompatibilitaL88("<CSC>99999</CSC>", "L01"))
    End Sub

    <Fact>
    Public Sub CompatibilitaImponibile()
        Assert.True(fr.CompatibilitaImponibile(CC().InnerXml, "1"))
        Assert.False(fr.CompatibilitaImponibile(CC().InnerXml, "2"))
    End Sub

    <Fact>
    Public Sub CodiceUfficioValidoNelMese()
        Assert.Equal("<CodUffQB>Roma</CodUffQB>", fr.NodoCodUffQB("QB1", "2014-03").OuterXml)
        Assert.Equal("Roma Nord", fr.StringaCodUffQB("QB1", "2014-04"))
        Assert.Equal("<CodUffQD>Milano</CodUffQD>", fr.NodoCodUffQD("QD1", "2014-03").OuterXml)
        Assert.Equal("Milano", fr.StringaCodUffQD("QD1", "2014-03"))
    End Sub

    <Fact>
    Public Sub CodiceUfficioAssente()
        ' An unknown office gives Nothing for the node and "" for the description, not an
        ' exception.
        Assert.Null(fr.NodoCodUffQB("QB9", "2014-03"))
        Assert.Equal("", fr.StringaCodUffQB("QB9", "2014-03"))
        ' QD1 exists, but not in 1999-12.
        Assert.Null(fr.NodoCodUffQD("QD1", "1999-12"))
        ' QB1 belongs to the QB table only, so asking the QD table for it finds nothing.
        Assert.Equal("", fr.StringaCodUffQD("QB1", "2014-03"))
    End Sub

    <Fact>
    Public Sub CodiceUfficioConMeseErrato()
        ' A month without the dash is rejected here, unlike the node methods that accept "201403".
        Assert.ThrowsAny(Of Exception)(Function() fr.StringaCodUffQB("QB1", "201403"))
    End Sub

    <Fact>
    Public Sub EsistenzaECompatibilitaDiCSCeCA()
        Assert.True(fr.EsisteCSC("11101"))
        Assert.True(fr.EsisteCA("1A", "2014-03"))
        Assert.True(fr.CompatibilitaCACA("1A", "2B", "2014-03"))
        Assert.True(fr.CompatibilitaCACSC("1A", "11101", "2014-03"))
        ' Swapping the two CA codes fails: the second one is the looked-up code and the first is
        ' its key, so order matters.
        Assert.False(fr.CompatibilitaCACA("2B", "1A", "2014-03"))
        Assert.False(fr.CompatibilitaCACSC("2B", "11101", "2014-03"))
    End Sub

    <Fact>
    Public Sub CSCInUnPeriodoQualsiasi()
        ' EsisteCSC accepts any answer but 9. 22202 answers 1 (present but not valid, see below),
        ' yet it still exists.
        Assert.True(fr.EsisteCSC("22202"))
        Assert.False(fr.EsisteCSC("99999"))
    End Sub

    <Fact>
    Public Sub CAFuoriDalPeriodo()
        Assert.True(fr.EsisteCA("9Z", "2010-12"))
        Assert.False(fr.EsisteCA("9Z", "2014-03"))
        Assert.False(fr.EsisteCA("8Y", "2010-12"))
    End Sub

    <Fact>
    Public Sub ValiditaCodice()
        Assert.Equal(0, fr.ValiditaCodice("CA", "1A", "201403"))
        Assert.Equal(0, fr.ValiditaCodiceNew("CACA", "2B", "201403", "1A"))
        Assert.Equal(0, fr.ValiditaCodice2("CSC", "11101"))
    End Sub

    <Fact>
    Public Sub ValiditaCodiceNoto9Ignoto()
        ' Answer 1 means present but not valid in the month. Answer 9 means absent, and an unknown
        ' table also answers 9 rather than throwing.
        Assert.Equal(1, fr.ValiditaCodice("CA", "9Z", "201403"))
        Assert.Equal(1, fr.ValiditaCodice2("CSC", "22202"))
        Assert.Equal(9, fr.ValiditaCodice("CA", "8Y", "201403"))
        Assert.Equal(9, fr.ValiditaCodiceNew("NESSUNA", "1A", "201403"))
        Assert.Equal(9, fr.ValiditaCodice2("CACA", "2B", "9Z"))
    End Sub

    <Fact>
    Public Sub ValiditaCodiceConMeseErrato()
        Assert.ThrowsAny(Of Exception)(Function() fr.ValiditaCodice("CA", "1A", "2014XX"))
    End Sub

    ''' <summary>
    ''' Term releases the loaded tables, so a later lookup throws NullReferenceException. The
    ''' Finally reloads them so that later tests still find tables even if an assertion fails.
    ''' </summary>
    <Fact>
    Public Sub InitETermDelGestore()
        Try
            GestoreControlliNew.Init(Tabelle.Cartella)
            Assert.Equal(0, fr.ValiditaCodiceNew("CA", "1A", "201403"))
            GestoreControlliNew.Term()
            Assert.Throws(Of NullReferenceException)(Function() fr.ValiditaCodiceNew("CA", "1A", "201403"))
        Finally
            GestoreControlliNew.Init(Tabelle.Cartella)
        End Try
    End Sub
End Class
