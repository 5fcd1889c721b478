Imports System.IO
Imports Xunit

Public Class NodiTests
    Private ReadOnly fr As New FenviRio

    ''' <summary>
    ''' Each test gets a new instance, so the tables always point back at the sample folder before
    ''' the test runs.
    ''' </summary>
    Public Sub New()
        FenviRio.ImpostaPercorsoAlternativo(Tabelle.Cartella)
    End Sub

    <Fact>
    Public Sub NodiCaratteristicheContributive()
        ' NodoCC gives the fullest node: CSC, every CA, the start and cessation data, and each
        ' interruption period with its start and end states as attributes.
        Assert.Equal("<CaratteristicheContributive><CSC>11101</CSC><CA>1A</CA><CA>2B</CA><Decorrenza>2010-01-01</Decorrenza><DataInizioAttivita />" &
                     "<TipoCessazione>0</TipoCessazione><AziendaSospesaNelPeriodo>N</AziendaSospesaNelPeriodo>" &
                     "<PeriodoInterruzione Inizio=""2014-03-10"" StatoIniziale=""A"" Fine=""2014-03-20"" StatoFinale=""B"" /></CaratteristicheContributive>",
                     fr.NodoCC("1234567890", "2014-03").OuterXml)
        ' The EMens variant keeps only the CSC and the CA codes of the same position.
        Assert.Equal("<CaratteristicheContributive><CSC>11101</CSC><CA>1A</CA><CA>2B</CA></CaratteristicheContributive>",
                     fr.NodoEMensCCNew("1234567890", "2014-03").OuterXml)
        ' The UniEMens variant adds PRE, ISTAT and SedeComp around the same CSC and CA.
        Assert.Equal("<CaratteristicheContributive><PRE>S</PRE><CSC>11101</CSC><CA>1A</CA><CA>2B</CA><ISTAT>058091</ISTAT><SedeComp>1203</SedeComp></CaratteristicheContributive>",
                     fr.NodoUniEMensCC("1234567890", "2014-03").OuterXml)
        Dim nodo As Xml.XmlNode = fr.NodoUniEMensCCNew("1234567890", "2014-03")
        ' The New variant reports a different SedeComp (7000 against 1203 above). It also adds the
        ' company's fiscal code and one UP element per unit.
        Assert.Equal("7000", nodo("SedeComp").InnerText)
        Assert.Equal("00743110157", nodo("CFAzienda").InnerText)
        Assert.Equal({"1", "2"}, From n As Xml.XmlNode In nodo.SelectNodes("UP") Select n.InnerText)
    End Sub

    <Fact>
    Public Sub PosizioneNonTrovataTornaNodoVuoto()
        ' When a position is not found, the result is an empty element, never Nothing, so callers
        ' can read HasChildNodes safely.
        Assert.Equal("<CaratteristicheContributive />", fr.NodoCC("0000000000", "2014-03").OuterXml)
        Assert.Equal("<CaratteristicheContributive />", fr.NodoUniEMensCCNew("1234567890", "2013-03").OuterXml)
    End Sub

    <Fact>
    Public Sub TipoCessazione2SaltataDaUniEMensCCeEMensCCNew()
        ' In 2014-04 the position has cessation type 2. NodoUniEMensCC and NodoEMensCCNew then
        ' give an empty node, while NodoUniEMensCCNew and NodoCC still return the CSC.
        Assert.False(fr.NodoUniEMensCC("1234567890", "2014-04").HasChildNodes)
        Assert.False(fr.NodoEMensCCNew("1234567890", "2014-04").HasChildNodes)
        Assert.Equal("11101", fr.NodoUniEMensCCNew("1234567890", "2014-04")("CSC").InnerText)
        Assert.Equal("11101", fr.NodoCC("1234567890", "2014-04")("CSC").InnerText)
    End Sub

    <Fact>
    Public Sub UniEMensCCTieneSoloCANumeroLettera()
        Dim nodo As Xml.XmlNode = fr.NodoUniEMensCC("1234567890", "2014-05")
        ' In 2014-05 only the CA codes shaped as a digit followed by a letter survive in the
        ' UniEMens node.
        Assert.Equal({"1A", "2B"}, From n As Xml.XmlNode In nodo.SelectNodes("CA") Select n.InnerText)
    End Sub

    <Fact>
    Public Sub TabellaMancanteTornaNodoVuoto()
        ' The folder holds only an empty CODICI table and no position tables. Every node builder
        ' must then return its empty element instead of failing. The Finally points the tables
        ' back at the sample folder for the other tests.
        Dim cartella As String = Path.Combine(Tabelle.Cartella, "vuota")
        Tabelle.SalvaCodici(cartella, <CODICI/>)
        Try
            FenviRio.ImpostaPercorsoAlternativo(cartella)
            Assert.Equal("<CaratteristicheContributive />", fr.NodoUniEMensCC("1234567890", "2014-03").OuterXml)
            Assert.Equal("<CarContrDMAG />", fr.NodoUniEMensCCDMAG("C0001", "2014-03").OuterXml)
            Assert.Equal("<CaratteristicheContributivePubblico />", fr.NodoUniEMensListaPosPA("80012345678", "1", "2014-03").OuterXml)
            ' Denominazione comes back as an explicit open and close pair with no text, not as a
            ' self-closing element.
            Assert.Equal("<Denominazione></Denominazione>", fr.NodoUniEMensCCEnpals_Denominazione("G1", "001", "2014-03").OuterXml)
        Finally
            FenviRio.ImpostaPercorsoAlternativo(Tabelle.Cartella)
        End Try
    End Sub

    <Fact>
    Public Sub NodiPosizioneSportSpettacolo()
        Assert.Equal("<Denominazione>Teatro</Denominazione>", fr.NodoUniEMensCCEnpals_Denominazione("G1", "001", "2014-03").OuterXml)
        Assert.Equal("<CodiceCategoria>042</CodiceCategoria>", fr.NodoUniEMensCCEnpals_CodiceCategoria("G1", "001", "2014-03").OuterXml)
    End Sub

    <Fact>
    Public Sub PosizioneSportSpettacoloNonTrovataTornaElementoVuoto()
        ' An unknown position gives the category element with empty text, not Nothing.
        Assert.Equal("<CodiceCategoria></CodiceCategoria>", fr.NodoUniEMensCCEnpals_CodiceCategoria("G1", "002", "2014-03").OuterXml)
    End Sub

    <Fact>
    Public Sub NodiPosizionePubblica()
        Dim nodo As Xml.XmlNode = fr.NodoUniEMensListaPosPA("80012345678", "1", "2014-03")
        ' DataSistema in the list node is 2014-03-31. The single-position lookup below gives
        ' 2014-03-30 and takes the month without the dash.
        Assert.Equal("2014-03-31", nodo("DataSistema").InnerText)
        Assert.Equal("<CodiceEnte tipoEnte=""E1"" natGiur=""2"" classificazione=""C3"" descNaturaGiuridica=""Ente"" descClassificazione=""Comune"">" &
                     "<Controllo TipoControllo=""T1"" descTipoControllo=""Controllo""><Attributi><Attributo>A1</Attributo><Codice>K1</Codice>" &
                     "<DataInizio>2014-01-01</DataInizio><DataFine>2014-12-31</DataFine></Attributi></Controllo></CodiceEnte>", nodo("CodiceEnte").OuterXml)
        Assert.Equal("2014-03-30", fr.NodoUniEMensPosPA("80012345678", "1", "201403", "80098765432", "2")("DataSistema").InnerText)
    End Sub

    <Fact>
    Public Sub PosizionePubblicaNonTrovata()
        Assert.False(fr.NodoUniEMensListaPosPA("80012345678", "2", "2014-03").HasChildNodes)
        ' The same fiscal code and unit given as both entity and position finds nothing.
        Assert.False(fr.NodoUniEMensPosPA("80012345678", "1", "2014-03", "80012345678", "1").HasChildNodes)
    End Sub

    <Fact>
    Public Sub NodiAgricoli()
        ' The agricultural nodes accept "2014-03", "2014/03" and "201403" as the month.
        Assert.Equal("<CarContrDMAG><CodiceFiscaleAzienda>00743110157</CodiceFiscaleAzienda><CodiceIstatAzienda>058091</CodiceIstatAzienda>" &
                     "<CodiceProgressivoAzienda>01</CodiceProgressivoAzienda><TipoDitta1>1</TipoDitta1><TipoDitta2>00</TipoDitta2></CarContrDMAG>",
                     fr.NodoUniEMensCCDMAG("C0001", "2014-03").OuterXml)
        Assert.Equal("<CarContrPosAgri><CodiceFiscaleAzienda>00743110157</CodiceFiscaleAzienda><CodiceIstatAzienda>058091</CodiceIstatAzienda>" &
                     "<CodiceProgressivoAzienda>01</CodiceProgressivoAzienda><TipoDitta1>1</TipoDitta1><TipoDitta2 /><Cognome /><Nome /><AziendaSomministratrice />" &
                     "<ListaAzCod><AzCod><CidaCod>C0002</CidaCod><CFCod>RSSMRA85T10A562S</CFCod></AzCod></ListaAzCod><ListaCodAg><CodAg>A1</CodAg><CodAg>A2</CodAg></ListaCodAg>" &
                     "<InfoAnag><DenominazioneUrbanistica /><Indirizzo>Via Roma</Indirizzo><Civico /><Edificio /><Frazione /><CodiceIstatResidenza />" &
                     "<ProvinciaResidenza /><CAPResidenza /><ComuneResidenza /></InfoAnag></CarContrPosAgri>",
                     fr.NodoUniEMensCCPosAgri("C0001", "2014/03", "00743110157").OuterXml)
        Assert.Equal("<CarContrPosAgriSomm><Esito>1</Esito><MotivoErrore>Sospesa</MotivoErrore><CodiceFiscaleAziendaSomm>00743110157</CodiceFiscaleAziendaSomm>" &
                     "<CodiceIstatAziendaSomm /><CodiceProgressivoAziendaSomm /><TipoDitta1Somm>2</TipoDitta1Somm><TipoDitta2Somm /></CarContrPosAgriSomm>",
                     fr.NodoUniEMensCCPosAgriSomm("C0002", "201403", "00743110157").OuterXml)
    End Sub

    <Fact>
    Public Sub NodiAgricoliFiltratiPerTipoRichiesta()
        ' Each agricultural node answers only for its own request type. C0002 is found by the
        ' supplier variant and C0001 by the plain one, so the crossed calls give empty nodes.
        Assert.False(fr.NodoUniEMensCCPosAgri("C0002", "2014-03", "00743110157").HasChildNodes)
        Assert.False(fr.NodoUniEMensCCPosAgriSomm("C0001", "2014-03", "00743110157").HasChildNodes)
    End Sub

    <Fact>
    Public Sub TipoDitta2EscapeDelTesto()
        ' The table value A&B is set as text and comes out escaped, not parsed as markup.
        Assert.Equal("<TipoDitta2>A&amp;B</TipoDitta2>", fr.NodoUniEMensCCPosAgri("C0003", "2014-03", "00743110157")("TipoDitta2").OuterXml)
    End Sub
End Class
