Imports System.IO
Imports System.Xml.Linq
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Tabelle di prova scritte in una cartella temporanea; ogni classe di test vi punta la libreria
Public Module Tabelle
    ''' <summary>
    ''' Filled by Scrivi when the module is first touched, so the tables are written once per run
    ''' and every test class reads the same folder; test parallelization is disabled for the whole
    ''' assembly, so classes never run at the same time against it.
    ''' </summary>
    Public ReadOnly Cartella As String = Scrivi()

    ''' <summary>
    ''' Each table lands in a subfolder of its own name, for example CarContr\CarContr.xml under the
    ''' root folder.
    ''' </summary>
    Public Sub Salva(cartella As String, nome As String, xml As XElement)
        Dim percorso As String = Path.Combine(cartella, nome, nome & ".xml")
        ' XElement.Save needs the folder to exist; CreateDirectory does nothing when it already
        ' exists, so repeated calls are harmless.
        Directory.CreateDirectory(Path.GetDirectoryName(percorso))
        xml.Save(percorso)
    End Sub

    ''' <summary>
    ''' The codes table keeps a fixed Controlli\XML\Codici.xml location instead of the per-name
    ''' layout used by Salva.
    ''' </summary>
    Public Sub SalvaCodici(cartella As String, codici As XElement)
        Dim percorso As String = Path.Combine(cartella, "Controlli", "XML", "Codici.xml")
        Directory.CreateDirectory(Path.GetDirectoryName(percorso))
        codici.Save(percorso)
    End Sub

    ' riga di una tabella dei codici
    Public Function Elemento(cod As String, Optional dal As String = "2000-01-01", Optional al As String = "9999-12-31", Optional descr As String = "") As XElement
        ' With the default bounds 2000-01-01 to 9999-12-31 a code is valid on every test date;
        ' passing al:="2010-12-31" gives a row that ended before the 2014 data.
        Return <ELEMENTO><Dal><%= dal %></Dal><Al><%= al %></Al><Cod><%= cod %></Cod><Descr><%= descr %></Descr></ELEMENTO>
    End Function

    Public Function Posizione(annoMese As String, stringaCA As String, tipoCessazione As String) As XElement
        ' Only the month, the CA string and the cessation type vary; every other field is fixed,
        ' so the rows of one matricola differ just in those three values.
        Return <PosContributiva>
                   <Matricola>1234567890</Matricola>
                   <AnnoMese><%= annoMese %></AnnoMese>
                   <CSC>11101</CSC>
                   <StringaCA><%= stringaCA %></StringaCA>
                   <DataVariazioneStato>2010-01-01</DataVariazioneStato>
                   <DataInizioAttivita>01/01/1900</DataInizioAttivita>
                   <TipoCessazione><%= tipoCessazione %></TipoCessazione>
                   <PresenzaSospensioni>N</PresenzaSospensioni>
                   <PeriodiInterruzione>2014-03-10,A,2014-03-20,B</PeriodiInterruzione>
                   <ISTAT>058091</ISTAT>
                   <SedeZonale>3</SedeZonale>
                   <SedeCompetente>7000</SedeCompetente>
                   <RaccUL></RaccUL>
                   <CodiceFiscaleAzienda>00743110157</CodiceFiscaleAzienda>
                   <UnitaProduttive> 1 , 2</UnitaProduttive>
               </PosContributiva>
    End Function

    Public Function PosizioneAgricola(cida As String, tipoRichiesta As String, esito As String, tipoDitta2 As String) As XElement
        ' Both CodiceISTATAzienda and CodiceIstatAzienda are written because XML element names are
        ' case-sensitive and they are distinct elements; ListaCIDACod starts and ends with a
        ' comma.
        Return <PosDMAGCC>
                   <CIDA><%= cida %></CIDA>
                   <AnnoMeseDenuncia>201403</AnnoMeseDenuncia>
                   <TipoRichiesta><%= tipoRichiesta %></TipoRichiesta>
                   <Esito><%= esito %></Esito>
                   <MotivoErrore>Sospesa</MotivoErrore>
                   <CodiceFiscale>00743110157</CodiceFiscale>
                   <CodiceFiscaleAziendaDich>00743110157</CodiceFiscaleAziendaDich>
                   <CodiceISTATAzienda>058091</CodiceISTATAzienda>
                   <CodiceIstatAzienda>058091</CodiceIstatAzienda>
                   <CodiceProgressivoAzienda>01</CodiceProgressivoAzienda>
                   <TipoDitta1>1</TipoDitta1>
                   <TipoDitta2><%= tipoDitta2 %></TipoDitta2>
                   <ListaCIDACod>,RSSMRA85T10A562S,C0002,</ListaCIDACod>
                   <ListaCodAg>A1,A2</ListaCodAg>
                   <Indirizzo>Via Roma</Indirizzo>
                   <CodiceFiscaleAziendaSomm>00743110157</CodiceFiscaleAziendaSomm>
                   <TipoDitta1Somm>2</TipoDitta1Somm>
               </PosDMAGCC>
    End Function

    Private Function Scrivi() As String
        ' The GUID in "N" format is 32 hex digits without hyphens, giving each run its own folder
        ' under the system temp path.
        Dim cartella As String = Path.Combine(Path.GetTempPath(), "FENVIRIO.Tests." & Guid.NewGuid().ToString("N"))
        ' Three positions of the same matricola for 2014-03, 2014-04 and 2014-05, with CA strings
        ' "1A,2B", "1A" and "1a, X1,2B,3,12C" (mixed case and spaces kept as written) and
        ' cessation types 0, 2 and 1.
        Salva(cartella, "CarContr", <CarContr>
                                        <%= Posizione("2014-03", "1A,2B", "0") %>
                                        <%= Posizione("2014-04", "1A", "2") %>
                                        <%= Posizione("2014-05", "1a, X1,2B,3,12C", "1") %>
                                    </CarContr>)
        ' A single PosSportSpet row, for period 2014-03.
        Salva(cartella, "CarContr_Enpals", <CarContr_Enpals>
                                               <PosSportSpet>
                                                   <CodiceGruppo>G1</CodiceGruppo>
                                                   <NumeroAttivita>001</NumeroAttivita>
                                                   <Periodo>2014-03</Periodo>
                                                   <Denominazione>Teatro</Denominazione>
                                                   <CodiceCategoria>042</CodiceCategoria>
                                               </PosSportSpet>
                                           </CarContr_Enpals>)
        ' The lambda builds a new car_cont_pub element on each call, so the declaring body and the
        ' nested ente below each get their own copy, differing only in dataSistema.
        Dim carContPub = Function(dataSistema As String) <car_cont_pub>
                                                             <dataSistema><%= dataSistema %></dataSistema>
                                                             <cod_ente>
                                                                 <tipoEnte>E1</tipoEnte>
                                                                 <idNaturaGiuridica>2</idNaturaGiuridica>
                                                                 <ancngCodClass>C3</ancngCodClass>
                                                                 <descNaturaGiuridica>Ente</descNaturaGiuridica>
                                                                 <descClassificazione>Comune</descClassificazione>
                                                                 <controlli><controllo>
                                                                     <tipoControllo>T1</tipoControllo>
                                                                     <descTipoControllo>Controllo</descTipoControllo>
                                                                     <attrs><attr><attributo>A1</attributo><codice>K1</codice><dataInizio>2014-01-01</dataInizio><dataFine>2014-12-31</dataFine></attr></attrs>
                                                                 </controllo></controlli>
                                                             </cod_ente>
                                                         </car_cont_pub>
        ' The declaring ente carries dataSistema 2014-03-31, and the one inside enti carries
        ' 2014-03-30, each with its own tax code and codInpdapEnteDich.
        Salva(cartella, "CarContr_PosPA", <CarContr_PosPA>
                                              <azienda>
                                                  <codFiscEnteDich>80012345678</codFiscEnteDich>
                                                  <codInpdapEnteDich>1</codInpdapEnteDich>
                                                  <annoMeseDenuncia>201403</annoMeseDenuncia>
                                                  <%= carContPub("2014-03-31") %>
                                                  <enti><ente>
                                                      <codFiscEnteDich>80098765432</codFiscEnteDich>
                                                      <codInpdapEnteDich>2</codInpdapEnteDich>
                                                      <%= carContPub("2014-03-30") %>
                                                  </ente></enti>
                                              </azienda>
                                          </CarContr_PosPA>)
        ' C0002 differs in request type and outcome, C0003 in TipoDitta2; the "A&B" value of C0003
        ' is written escaped as &amp; when the document is saved.
        Salva(cartella, "CarContr_DMAG", <CarContr_DMAG>
                                             <%= PosizioneAgricola("C0001", "P", "0", "00") %>
                                             <%= PosizioneAgricola("C0002", "S", "1", "00") %>
                                             <%= PosizioneAgricola("C0003", "P", "0", "A&B") %>
                                         </CarContr_DMAG>)
        ' Each child of CODICI is one code table whose ASCENDENTE attribute holds pipe-separated
        ' values; Q3TC 00, CA 9Z and CSC 22202 end on 2010-12-31, while CODUFFQB holds QB1 twice
        ' with adjacent periods, Roma up to 2014-03-31 and Roma Nord from 2014-04-01.
        SalvaCodici(cartella, <CODICI>
                                  <QUALTC ASCENDENTE="1|F"><%= Elemento("00") %></QUALTC>
                                  <TIPOLAV ASCENDENTE="11101|1|F|00"><%= Elemento("01") %></TIPOLAV>
                                  <Q3TC ASCENDENTE="D"><%= Elemento("00", al:="2010-12-31") %></Q3TC>
                                  <MALATTIA ASCENDENTE="11101"><%= Elemento("MA1") %></MALATTIA>
                                  <MATERNITA ASCENDENTE="11101"><%= Elemento("MB1") %></MATERNITA>
                                  <L88 ASCENDENTE="11101"><%= Elemento("L01") %></L88>
                                  <CIG ASCENDENTE="11101|1"><%= Elemento("CIG") %></CIG>
                                  <IMPONIBILE ASCENDENTE="11101"><%= Elemento("1") %></IMPONIBILE>
                                  <CA><%= Elemento("1A") %><%= Elemento("9Z", al:="2010-12-31") %></CA>
                                  <CACA ASCENDENTE="1A"><%= Elemento("2B") %></CACA>
                                  <CACSC ASCENDENTE="11101"><%= Elemento("1A") %></CACSC>
                                  <CSC><%= Elemento("11101") %><%= Elemento("22202", al:="2010-12-31") %></CSC>
                                  <CODUFFQB>
                                      <%= Elemento("QB1", al:="2014-03-31", descr:="Roma") %>
                                      <%= Elemento("QB1", dal:="2014-04-01", descr:="Roma Nord") %>
                                  </CODUFFQB>
                                  <CODUFFQD><%= Elemento("QD1", descr:="Milano") %></CODUFFQD>
                              </CODICI>)
        ' This root path becomes Tabelle.Cartella, the value each test class passes to
        ' FenviRio.ImpostaPercorsoAlternativo.
        Return cartella
    End Function
End Module
