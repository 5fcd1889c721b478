Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.Schema

Public Class FenviRio
    Implements IDisposable

    ''' <summary>
    ''' Helper for code tables and compatibility checks, created in the constructor and cleared by
    ''' Dispose; after Dispose, every method that calls through m_GC raises NullReferenceException.
    ''' </summary>
    Private m_GC As GestoreControlli
    ''' <summary>
    ''' Calendar helper behind the week/month methods; like m_GC it lives from the constructor until
    ''' Dispose.
    ''' </summary>
    Private m_GS As GestoreSettimane

    Dim m_TipoService As Integer = 0


#Region " Costruttore e gestione della sessione "

    'per cambiare path delle tabelle se indicato nel webconfig
    Shared _percorsoAlternativo As String

    ''' <summary>
    ''' Sets the Shared folder that the file-based builders read from and forwards the same value to
    ''' GestoreControlli. Being Shared, it switches the source for every instance at once; Nothing
    ''' or an empty string sends the builders back to AppDomain.CurrentDomain.BaseDirectory.
    ''' </summary>
    Public Shared Sub ImpostaPercorsoAlternativo(percorsoAlternativo As String)
        _percorsoAlternativo = percorsoAlternativo
        GestoreControlli.ImpostaPercorsoAlternativo(percorsoAlternativo)
    End Sub

    ''' <summary>
    ''' Each instance owns its own GestoreControlli and GestoreSettimane, so the wrappers on one
    ''' instance share those two objects while separate instances do not.
    ''' </summary>
    Public Sub New()
        m_GC = New GestoreControlli
        m_GS = New GestoreSettimane()
    End Sub

#End Region

#Region " Funzioni pubbliche "

#Region "Tabelle CA/QA"

    ''' <summary>
    ''' Returns INPSTOOLS.Matricola's validated form when MatricolaEsatta accepts the input,
    ''' otherwise an empty string, so callers test for "" rather than for Nothing.
    ''' </summary>
    Public Function MatricolaEsatta(sMatr As String) As String
        CodeProfiler.Prof_StartMethod()
        Dim Matr As New INPSTOOLS.Matricola

        If Matr.MatricolaEsatta(sMatr) Then
            ' La matricola e' esatta: popolo il campo.
            sMatr = Matr.MatricolaValidata
        Else
            ' La matricola non e' esatta: popolo a vuoto il campo.
            sMatr = ""
        End If
        CodeProfiler.Prof_EndMethod(sMatr)
        Return sMatr
    End Function

    Public Function CodiceFiscaleEsatto(scodFisc As String) As String
        CodeProfiler.Prof_StartMethod()
        Dim scodFiscEsatto As String

        ' Values whose first eight characters are "MATRINPS" skip validation and are returned
        ' unchanged; any other value is checked by INPSTOOLS.CodiceFiscale and replaced by
        ' CodiceFiscaleValidato, or by an empty string when Esatto is false.
        If (Mid(scodFisc, 1, 8) = "MATRINPS") Then
            scodFiscEsatto = scodFisc
        Else
            Dim codFisc As New INPSTOOLS.CodiceFiscale
            codFisc.CodiceFiscale = scodFisc
            If (codFisc.Esatto) Then
                scodFiscEsatto = codFisc.CodiceFiscaleValidato
            Else
                scodFiscEsatto = ""
            End If
        End If
        CodeProfiler.Prof_EndMethod(String.Format("scodFisc={0}", scodFisc))
        Return scodFiscEsatto
    End Function

#End Region

#Region "Tabelle parametri sett/gg/mese"

    ' TABELLA PARAMETRI
    ' ritorna idsettimana dalla data
    Public Function GetSettimanabyGiorno(AnnoMeseGiorno As String) As Integer
        ' The input is split by position with no length check: the last two characters become the
        ' day, implicitly converted to Integer so non-digits throw InvalidCastException, and the
        ' first six become the year-month. "12345678" gives day 78 and month "123456"; a
        ' four-character input such as "1234" gives day 34 and month "1234", the two parts
        ' overlapping.
        CodeProfiler.Prof_StartMethod()
        Dim mese As String
        Dim giorno As Integer
        Dim idsett As Integer

        ' legge lo yyyymmgg
        giorno = Right(AnnoMeseGiorno, 2)
        mese = Left(AnnoMeseGiorno, 6)

        ' chiama la funzione nel gestore settimane
        idsett = m_GS.GetIdSettimanabyGG(giorno, mese)
        CodeProfiler.Prof_EndMethod(String.Format("AnnoMeseGiorno={0}", AnnoMeseGiorno))
        Return idsett
    End Function

    ''' <summary>
    ''' Same positional split as GetSettimanabyGiorno, but the week id comes from the Result of
    ''' GestoreControlliNew.CachedIdSettimanaByGG, so m_GS is not involved and the call still works
    ''' after Dispose.
    ''' </summary>
    Public Function GetSettimanabyGiornoNew(AnnoMeseGiorno As String) As Integer
        CodeProfiler.Prof_StartMethod()
        Dim mese As String
        Dim giorno As Integer

        ' legge lo yyyymmgg
        giorno = Right(AnnoMeseGiorno, 2)
        mese = Left(AnnoMeseGiorno, 6)

        ' chiama la funzione nel gestore controlli
        CodeProfiler.Prof_EndMethod(String.Format("AnnoMeseGiorno={0}", AnnoMeseGiorno))
        Return GestoreControlliNew.CachedIdSettimanaByGG(giorno, mese).Result
    End Function

    ' TABELLA SETTIMANA/MESE
    '' torna DAL e AL dalle settimane in formato GG/MM/AAAA 
    Public Function InizioFineSettimana(IdSettimana As Integer, Anno As String, Optional Mese As Integer = 0) As String
        ' Delegates to m_GS with Mese passed as given, 0 when omitted; the start/end text is
        ' whatever GestoreSettimane.InizioFineSettimana produces.
        CodeProfiler.Prof_StartMethod()
        Dim rs As String = m_GS.InizioFineSettimana(IdSettimana, Anno, Mese)
        CodeProfiler.Prof_EndMethod(String.Format("IdSettimana={0} Anno={1} Mese={2}", IdSettimana, Anno, Mese))
        Return rs
    End Function
    ''' <summary>
    ''' Answers from the instance's GestoreSettimane; SettimanaMeseNew answers the same question
    ''' from the GestoreControlliNew cache instead.
    ''' </summary>
    Public Function SettimanaMese(IdSettimana As Integer, AnnoMese As String) As Boolean
        CodeProfiler.Prof_StartMethod()
        Dim rs As Boolean = m_GS.SettimanaMese(IdSettimana, AnnoMese)
        CodeProfiler.Prof_EndMethod(String.Format("IdSettimana={0} AnnoMese={1}", IdSettimana, AnnoMese))
        Return rs
    End Function

    ''' <summary>
    ''' Reads the cached lookup's Result directly, with no CodeProfiler calls and no use of m_GS, so
    ''' it keeps working after Dispose.
    ''' </summary>
    Public Function SettimanaMeseNew(IdSettimana As Integer, AnnoMese As String) As Boolean
        Return GestoreControlliNew.CachedSettimanaMese(IdSettimana, AnnoMese).Result
    End Function

    ''' <summary>
    ''' The ConAss, ConCess and ConAssCess variants pass the extra hiring and/or termination values
    ''' straight to the same-named m_GS methods; these wrappers add only profiling.
    ''' </summary>
    Public Function SettimanaMeseConAss(idSettimana As Integer, AnnoMese As String, sAssunzione As Integer) As Boolean
        CodeProfiler.Prof_StartMethod()
        Dim rs As Boolean = m_GS.SettimanaMeseConAss(idSettimana, AnnoMese, sAssunzione)
        CodeProfiler.Prof_EndMethod(String.Format("IdSettimana={0} AnnoMese={1} sAssunzione={2}", idSettimana, AnnoMese, sAssunzione))
        Return rs
    End Function
    Public Function SettimanaMeseConCess(idSettimana As Integer, AnnoMese As String, sLicenziamento As Integer) As Boolean
        CodeProfiler.Prof_StartMethod()
        Dim rs As Boolean = m_GS.SettimanaMeseConCess(idSettimana, AnnoMese, sLicenziamento)
        CodeProfiler.Prof_EndMethod(String.Format("IdSettimana={0} AnnoMese={1} sLicenziamento={2}", idSettimana, AnnoMese, sLicenziamento))
        Return rs
    End Function
    Public Function SettimanaMeseConAssCess(idSettimana As Integer, AnnoMese As String, sAssunzione As Integer, sLicenziamento As Integer) As Boolean
        CodeProfiler.Prof_StartMethod()
        Dim rs As Boolean = m_GS.SettimanaMeseConAssCess(idSettimana, AnnoMese, sAssunzione, sLicenziamento)
        CodeProfiler.Prof_EndMethod(String.Format("IdSettimana={0} AnnoMese={1} sAssunzione={2} sLicenziamento={3}", idSettimana, AnnoMese, sAssunzione, sLicenziamento))
        Return rs
    End Function

    ' TABELLA DI BASE SETTIMANE/MESE
    Public Function SettimanaLavDomicilio(idSettimana As Integer, InizioCommessa As String, AnnoMese As String) As Boolean
        ' Forwards to GestoreSettimane.SettimanaLavoratoriDomicilio, whose name differs from this
        ' wrapper's, passing InizioCommessa between the week and the year-month.
        CodeProfiler.Prof_StartMethod()
        Dim bRet As Boolean = m_GS.SettimanaLavoratoriDomicilio(idSettimana, InizioCommessa, AnnoMese)
        CodeProfiler.Prof_EndMethod(String.Format("IdSettimana={0} InizioCommessa={1} AnnoMese={2}", idSettimana, InizioCommessa, AnnoMese))
        Return bRet
    End Function
    ' torna array di idsettimana nel mese AAAA-MM
    Public Function SettimaneDelMese(AnnoMeseDenuncia As String) As Array
        ' Returns the untyped Array produced by m_GS as is, so callers must convert its elements
        ' themselves.
        CodeProfiler.Prof_StartMethod()
        Dim rs As Array = m_GS.SettimaneDelMese(AnnoMeseDenuncia)
        CodeProfiler.Prof_EndMethod(String.Format("AnnoMeseDenuncia={0}", AnnoMeseDenuncia))
        Return rs
    End Function
    ' torna numero di giorni tra due date
    Public Function QuantiGiorni(Dal As String, Al As String) As Integer
        ' Both counting methods that follow leave the meaning and format of Dal and Al entirely to
        ' m_GS; the wrappers only time and log the call.
        CodeProfiler.Prof_StartMethod()
        Dim iRet As Integer = m_GS.QuantiGiorni(Dal, Al)
        CodeProfiler.Prof_EndMethod(String.Format("Dal={0} Al={1}", Dal, Al))
        Return iRet
    End Function
    ' torna numero di settimane tra due mesi
    Public Function QuanteSettimane(Dal As String, Al As String) As Integer
        CodeProfiler.Prof_StartMethod()
        Dim iRet As Integer = m_GS.QuanteSettimane(Dal, Al)
        CodeProfiler.Prof_EndMethod(String.Format("Dal={0} Al={1}", Dal, Al))
        Return iRet
    End Function
    ' numero di settimane in un mese
    Public Function QuanteSettimaneMese(AnnoMese As String) As Integer
        CodeProfiler.Prof_StartMethod()
        Dim iRet As Integer = m_GS.QuanteSettimaneMese(AnnoMese)
        CodeProfiler.Prof_EndMethod(String.Format("AnnoMese={0}", AnnoMese))
        Return iRet
    End Function

#End Region

#Region "Tabella tabb_controlli"

    ''' <summary>
    ''' Each check in this region forwards its arguments unchanged to m_GC and returns that Boolean;
    ''' the arguments are logged to CodeProfiler on exit.
    ''' </summary>
    Public Function CompatibilitaQualTC(Qual1 As String, Qual2 As String, TipoContribuzione As String) As Boolean
        CodeProfiler.Prof_StartMethod()
        Dim bCompatibile As Boolean = m_GC.Compatibile(Qual1, Qual2, TipoContribuzione)
        CodeProfiler.Prof_EndMethod(String.Format("Qual1={0} Qual2={1} TipoContribuzione={2}", Qual1, Qual2, TipoContribuzione))
        Return bCompatibile
    End Function

    Public Function CompatibilitaTipoLav(TipoLav As String, Dal As String, strCC As String, Qual1 As String, Qual2 As String, TC As String) As Boolean
        CodeProfiler.Prof_StartMethod()
        Dim bCompatibile As Boolean = m_GC.CompatibileTipoLav(TipoLav, Dal, strCC, Qual1, Qual2, TC)
        CodeProfiler.Prof_EndMethod(String.Format("TipoLav={0} Dal={1} strCC={2} Qual1={3} Qual2={4} TC={5}", TipoLav, Dal, strCC, Qual1, Qual2, TC))
        Return bCompatibile
    End Function
    ''' <summary>
    ''' Differs from CompatibilitaTipoLav only in taking strCC as Object, which reaches
    ''' CompatibileTipoLav1 without conversion.
    ''' </summary>
    Public Function CompatibilitaTipoLav1(TipoLav As String, Dal As String, strCC As Object, Qual1 As String, Qual2 As String, TC As String) As Boolean
        CodeProfiler.Prof_StartMethod()
        Dim bCompatibile As Boolean = m_GC.CompatibileTipoLav1(TipoLav, Dal, strCC, Qual1, Qual2, TC)
        CodeProfiler.Prof_EndMethod(String.Format("TipoLav={0} Dal={1} strCC={2} Qual1={3} Qual2={4} TC={5}", TipoLav, Dal, strCC, Qual1, Qual2, TC))
        Return bCompatibile
    End Function


    ''' <summary>
    ''' Polarity is inverted here: True means incompatible, unlike the Compatibilita* methods around
    ''' it.
    ''' </summary>
    Public Function IncompatibilitaQual3TC(Qual3 As String, TipoContribuzione As String, Qdata As String) As Boolean
        CodeProfiler.Prof_StartMethod()
        Dim bIncompatibile As Boolean = m_GC.IncompatibileQ3TC(Qual3, TipoContribuzione, Qdata)
        CodeProfiler.Prof_EndMethod(String.Format("Qual3={0} TipoContribuzione={1} Qdata={2}", Qual3, TipoContribuzione, Qdata))
        Return bIncompatibile
    End Function
    Public Function CompatibilitaMalattia(strCC As String, CodEvento As String) As Boolean
        CodeProfiler.Prof_StartMethod()
        Dim bCompatibile As Boolean = m_GC.CompatibileMalattia(strCC, CodEvento)
        CodeProfiler.Prof_EndMethod(String.Format("strCC={0} CodEvento={1}", strCC, CodEvento))
        Return bCompatibile
    End Function
    Public Function CompatibilitaMaternita(strCC As String, CodEvento As String) As Boolean
        CodeProfiler.Prof_StartMethod()
        ' Builds a fresh GestoreControlli for this call rather than using m_GC, so the result does
        ' not depend on the constructor's instance and the method still runs after Dispose.
        Dim GC As New GestoreControlli
        Dim bCompatibile As Boolean = GC.CompatibileMaternita(strCC, CodEvento)
        CodeProfiler.Prof_EndMethod(String.Format("strCC={0} CodEvento={1}", strCC, CodEvento))
        Return bCompatibile
    End Function
    Public Function CompatibilitaL88(strCC As String, CodEvento As String) As Boolean
        CodeProfiler.Prof_StartMethod()
        Dim bCompatibile As Boolean = m_GC.CompatibileL88(strCC, CodEvento)
        CodeProfiler.Prof_EndMethod(String.Format("strCC={0} CodEvento={1}", strCC, CodEvento))
        Return bCompatibile
    End Function
    Public Function CompatibilitaCig(strCC As String, Qual1 As String, CodEvento As String) As Boolean
        CodeProfiler.Prof_StartMethod()
        Dim bCompatibile As Boolean = m_GC.CompatibileCig(strCC, Qual1, CodEvento)
        CodeProfiler.Prof_EndMethod(String.Format("strCC={0} Qual1={1} CodEvento={2}", strCC, Qual1, CodEvento))
        Return bCompatibile
    End Function
    Public Function CompatibilitaImponibile(strCC As String, Qual1 As String) As Boolean
        CodeProfiler.Prof_StartMethod()
        Dim bCompatibile As Boolean = m_GC.CompatibileImponibile(strCC, Qual1)
        CodeProfiler.Prof_EndMethod(String.Format("strCC={0} Qual1={1}", strCC, Qual1))
        Return bCompatibile
    End Function

    ' torna il nodo CC dell'azienda (solo codice CSC) nel mese evento 
    Public Function NodoCC(Matr As String, AnnoMese As String) As XmlNode
        ' Owner document for the returned element only; the element is never appended to it, so a
        ' caller must ImportNode it before inserting it into another document.
        Dim xmlCarContr As New XmlDocument
        Dim xmlPosContr As New XmlDocument
        Dim xmlNodoCC As XmlNode
        Dim xnPosContr As XmlNode

        Dim StringaPConn As String

        Dim sCa As String, sDataIniz As String, sDataAttiv As String
        Dim inz As Integer

        Dim filterCC As String

        ' Any failure below ends in the Catch: a missing child element (SelectSingleNode returns
        ' Nothing and InnerText then throws), a malformed file, or markup that does not parse when
        ' assigned to InnerXml. Values from the file are concatenated as they are.
        Try

            ' crea il nodo che ritorna l'XML
            xmlNodoCC = xmlPosContr.CreateNode(XmlNodeType.Element, "CaratteristicheContributive", "")

            ' prelva la Matr e legge dal file XML
            Dim strPath As String = If(String.IsNullOrEmpty(_percorsoAlternativo), AppDomain.CurrentDomain.BaseDirectory, _percorsoAlternativo)
            ' The path is rebuilt on each call from _percorsoAlternativo, so a later
            ' ImpostaPercorsoAlternativo applies to the next call, and the whole file is read from
            ' disk every time.
            Dim dirFilePosContr As String = IO.Path.Combine(strPath, "CarContr")
            Dim filePosContr As String = IO.Path.Combine(dirFilePosContr, "CarContr.xml")

            ' A missing file is not an error: the method then returns the empty
            ' CaratteristicheContributive element.
            If System.IO.File.Exists(filePosContr) Then
                xmlCarContr.Load(filePosContr)

                ' Both arguments pass through LetteraleXPath, so any quote characters in them are
                ' matched as literal text; the comparison is on exact element text, so AnnoMese
                ' must be in the same format as the stored AnnoMese.
                filterCC = "//PosContributiva" & _
                   "[Matricola = " & LetteraleXPath(Matr) & " and " & _
                   "AnnoMese = " & LetteraleXPath(AnnoMese) & "]"

                ' SelectSingleNode returns the first match in document order, so later records
                ' with the same Matricola and AnnoMese are ignored.
                xnPosContr = xmlCarContr.SelectSingleNode(filterCC)

                If Not xnPosContr Is Nothing Then
                    Dim xmlNodo As XmlNode = xnPosContr

                    ' prima parte del nodo ritornato (PCAzienda)
                    StringaPConn = ""

                    ' CSC 
                    StringaPConn = StringaPConn & "<CSC>" & xmlNodo.SelectSingleNode("CSC").InnerText & "</CSC>"

                    ' CA
                    Try
                        ' The Try/Catch turns a missing StringaCA element into an empty list
                        ' instead of an error.
                        sCa = xmlNodo.SelectSingleNode("StringaCA").InnerText.Trim()
                    Catch
                        sCa = ""
                    End Try

                    If sCa.Trim() <> "" Then
                        Dim arCa() As String
                        ' elaborazione dell'array di caratteristiche contributive
                        arCa = Split(sCa, ",")

                        ' elaborazione nodi
                        For inz = 0 To arCa.Length - 1
                            ' Each comma-separated item becomes one CA element exactly as split,
                            ' with no per-item trimming or validation: "1A, 2B" yields
                            ' <CA>1A</CA><CA> 2B</CA>.
                            StringaPConn = StringaPConn & "<CA>" & arCa(inz) & "</CA>"
                        Next
                    End If

                    ' data decorrenza
                    sDataIniz = xmlNodo.SelectSingleNode("DataVariazioneStato").InnerText
                    ' A date is written only when IsDate accepts it under the current culture and
                    ' its year is after 1900; a year of 1900 or earlier, or unparsable text, gives
                    ' an empty Decorrenza element, so the element appears whenever the source node
                    ' exists.
                    If IsDate(sDataIniz) Then
                        If Year(sDataIniz) > 1900 Then
                            StringaPConn = StringaPConn & "<Decorrenza>" & sDataIniz & "</Decorrenza>"
                        Else
                            StringaPConn = StringaPConn & "<Decorrenza />"
                        End If
                    Else
                        StringaPConn = StringaPConn & "<Decorrenza />"
                    End If

                    ' Same date rule as Decorrenza, applied to DataInizioAttivita.
                    sDataAttiv = xmlNodo.SelectSingleNode("DataInizioAttivita").InnerText
                    If IsDate(sDataAttiv) Then
                        If Year(sDataAttiv) > 1900 Then
                            StringaPConn = StringaPConn & "<DataInizioAttivita>" & sDataAttiv & "</DataInizioAttivita>"
                        Else
                            StringaPConn = StringaPConn & "<DataInizioAttivita />"
                        End If
                    Else
                        StringaPConn = StringaPConn & "<DataInizioAttivita />"
                    End If

                    ' data prelievo carcont
                    If xmlNodo.SelectSingleNode("DataPrelievoCarContrPC") IsNot Nothing Then
                        ' Unlike the two dates above, this element is optional in the source: when
                        ' absent nothing is written, while a present but unparsable value, or one
                        ' with a year of 1900 or earlier, gives an empty element.
                        Dim dataPrelievoCarContrPC As String = xmlNodo.SelectSingleNode("DataPrelievoCarContrPC").InnerText
                        If dataPrelievoCarContrPC IsNot Nothing Then
                            If IsDate(dataPrelievoCarContrPC) Then
                                If Year(dataPrelievoCarContrPC) > 1900 Then
                                    StringaPConn = StringaPConn & "<DataPrelievoCarContrPC>" & dataPrelievoCarContrPC & "</DataPrelievoCarContrPC>"
                                Else
                                    StringaPConn = StringaPConn & "<DataPrelievoCarContrPC />"
                                End If
                            Else
                                StringaPConn = StringaPConn & "<DataPrelievoCarContrPC />"
                            End If
                        End If
                    End If
                    ' tipo cessazione
                    StringaPConn = StringaPConn & "<TipoCessazione>" & xmlNodo.SelectSingleNode("TipoCessazione").InnerText & "</TipoCessazione>"

                    ' azienda sospesa nel periodo
                    StringaPConn = StringaPConn & "<AziendaSospesaNelPeriodo>" & xmlNodo.SelectSingleNode("PresenzaSospensioni").InnerText & "</AziendaSospesaNelPeriodo>"

                    ' periodi di interruzione
                    If Not String.IsNullOrEmpty(xmlNodo.SelectSingleNode("PeriodiInterruzione").InnerText) Then
                        ' PeriodiInterruzione is a "|"-separated list of periods, each with four
                        ' comma-separated fields: "a,b,c,d|e,f,g,h" produces two
                        ' PeriodoInterruzione elements, the first with Inizio="a"
                        ' StatoIniziale="b" Fine="c" StatoFinale="d". A period with fewer than
                        ' four fields throws IndexOutOfRangeException, which the Catch re-raises.
                        Dim PeriodiInterruzione() As String = xmlNodo.SelectSingleNode("PeriodiInterruzione").InnerText.Split("|")
                        For Each periodo In PeriodiInterruzione
                            Dim periodoInterruzione() As String = periodo.Split(",")
                            StringaPConn = StringaPConn & "<PeriodoInterruzione" + _
                                                          " Inizio=""" + periodoInterruzione(0) + """" + _
                                                          " StatoIniziale=""" + periodoInterruzione(1) + """" + _
                                                          " Fine=""" + periodoInterruzione(2) + """" + _
                                                          " StatoFinale=""" + periodoInterruzione(3) + """/>"
                        Next
                    End If

                    ' end
                    xmlNodoCC.InnerXml = StringaPConn

                    ' rimozione oggetti
                    xmlNodo = Nothing
                End If

            End If


        Catch ex As Exception
            xmlNodoCC = Nothing
            ' Inside a Catch the Err object reflects the caught exception, so Err.Raise throws a
            ' new error carrying its number, source and description, and the caller receives an
            ' exception rather than a node.
            Err.Raise(Err.Number, Err.Source, Err.Description, Err.HelpFile, Err.HelpContext)
        End Try

        ' On normal completion the result is always the created element, left empty when the file
        ' or the record was not found.
        NodoCC = xmlNodoCC

    End Function


    ' torna il nodo compatibilità ENPALS dell'azienda (Codice categoria e denominazione) nel mese evento 
    Public Function NodoUniEMensCCEnpals_Denominazione(CodiceGruppo As String, NumeroAttivita As String, AnnoMese As String) As XmlNode
        ' Both Enpals lookups go through GetNodoPosSportSpet and pick one child. When no
        ' PosSportSpet matches, or the file is missing, they return a new detached element with
        ' that name and empty text; when a record matches but lacks the child, they return
        ' Nothing.
        CodeProfiler.Prof_StartMethod()
        Dim nodoRet As XmlNode = GetNodeElement(GetNodoPosSportSpet(CodiceGruppo, NumeroAttivita, AnnoMese), "Denominazione", "")
        CodeProfiler.Prof_EndMethod(String.Format("CodiceGruppo={0} NumeroAttivita={1} AnnoMese={2}", CodiceGruppo, NumeroAttivita, AnnoMese))
        Return nodoRet
    End Function

    ' torna il nodo compatibilità ENPALS dell'azienda (Codice categoria e denominazione) nel mese evento 
    Public Function NodoUniEMensCCEnpals_CodiceCategoria(CodiceGruppo As String, NumeroAttivita As String, AnnoMese As String) As XmlNode
        ' Same path as the Denominazione variant, selecting CodiceCategoria; each call reloads the
        ' file.
        CodeProfiler.Prof_StartMethod()
        Dim nodoRet As XmlNode = GetNodeElement(GetNodoPosSportSpet(CodiceGruppo, NumeroAttivita, AnnoMese), "CodiceCategoria", "")
        CodeProfiler.Prof_EndMethod(String.Format("CodiceGruppo={0} NumeroAttivita={1} AnnoMese={2}", CodiceGruppo, NumeroAttivita, AnnoMese))
        Return nodoRet
    End Function

    ''' <summary>
    ''' Returns Nothing both when node is Nothing and when node has no such child; the overload with
    ''' defaultValue differs only in the first case.
    ''' </summary>
    Private Function GetNodeElement(node As XmlNode, nodeName As String) As XmlNode
        Dim nodeElement As XmlNode = Nothing
        If node IsNot Nothing Then
            nodeElement = node.SelectSingleNode(nodeName)
        End If
        Return nodeElement
    End Function
    Private Function GetNodeElement(node As XmlNode, nodeName As String, defaultValue As String) As XmlNode
        Dim nodeElement As XmlNode = Nothing
        If node IsNot Nothing Then
            nodeElement = node.SelectSingleNode(nodeName)
        Else
            ' A missing parent yields a detached element holding defaultValue, while a present
            ' parent without the child still yields Nothing, because SelectSingleNode's result is
            ' returned as is.
            nodeElement = CreateNode(nodeName, defaultValue)
        End If
        Return nodeElement
    End Function

    Private Function CreateNode(nodeName As String, nodeValue As String) As XmlNode
        Dim xml As New XmlDocument()
        ' Each call creates its own throwaway XmlDocument as owner, and the element is attached to
        ' no tree, so inserting it elsewhere requires ImportNode.
        Dim XmlInternalNode As XmlNode = xml.CreateNode(XmlNodeType.Element, nodeName, "")
        XmlInternalNode.InnerText = nodeValue
        Return XmlInternalNode
    End Function

    ' rende un valore come letterale stringa XPath 1.0
    Private Shared Function LetteraleXPath(valore As String) As String
        ' XPath 1.0 string literals have no escape sequence, so the delimiter is chosen from
        ' whichever quote character the value lacks; Nothing is treated as an empty value.
        If valore Is Nothing Then valore = ""
        ' No apostrophe: wrap in apostrophes, e.g. abc becomes 'abc'.
        If Not valore.Contains("'") Then Return "'" & valore & "'"
        ' Apostrophe but no double quote: wrap in double quotes, e.g. l'anno becomes "l'anno".
        If Not valore.Contains("""") Then Return """" & valore & """"
        ' Both quote kinds present: close the literal at each apostrophe, insert "'" and reopen,
        ' so a'b"c becomes concat('a',"'",'b"c'), which evaluates to the original text.
        Return "concat('" & valore.Replace("'", "',""'"",'") & "')"
    End Function

    ''' <summary>
    ''' Returns the first PosSportSpet whose CodiceGruppo, NumeroAttivita and Periodo equal the
    ''' arguments, AnnoMese being compared with Periodo unchanged, or Nothing when the file is
    ''' missing or nothing matches. There is no Try, so load and parse errors reach the caller as
    ''' thrown.
    ''' </summary>
    Private Function GetNodoPosSportSpet(CodiceGruppo As String, NumeroAttivita As String, AnnoMese As String) As XmlNode
        ' prelva la Matr e legge dal file XML
        Dim strPath As String = If(String.IsNullOrEmpty(_percorsoAlternativo), AppDomain.CurrentDomain.BaseDirectory, _percorsoAlternativo)
        Dim dirFilePosContr As String = IO.Path.Combine(strPath, "CarContr_Enpals")
        Dim filePosContr As String = IO.Path.Combine(dirFilePosContr, "CarContr_Enpals.xml")
        Dim xnPosSportSpet As XmlNode = Nothing
        If File.Exists(filePosContr) Then
            Dim xmlCarContrEnpals As New XmlDocument()
            xmlCarContrEnpals.Load(filePosContr)

            Dim filterCC As String = ""

            ' se il documento è popolato allora viene filtrato il CC
            filterCC = String.Format("//PosSportSpet[CodiceGruppo={0} and NumeroAttivita={1} and Periodo={2}]", LetteraleXPath(CodiceGruppo), LetteraleXPath(NumeroAttivita), LetteraleXPath(AnnoMese))

            ' ricerca nodo
            xnPosSportSpet = xmlCarContrEnpals.SelectSingleNode(filterCC)
        End If

        Return xnPosSportSpet

    End Function


    ' torna il nodo CC dell'azienda (codice CSC e altro) nel mese evento 
    Public Function NodoUniEMensCC(Matr As String, AnnoMese As String) As XmlNode
        ' uso questa classe temporaneamente
        Dim ut As New INPSTOOLS.Utility
        ' The INPSTOOLS.Utility created just above serves only the MyIsNumeric check in the CA
        ' filter below.
        Dim xmlCarContr As New XmlDocument
        Dim xmlPosContr As New XmlDocument
        Dim xmlNodoCC As XmlNode
        Dim xnPosContr As XmlNode

        Dim StringaPConn As String
        Dim SedeComp_Str As String
        Dim SedeZonale_num As Integer
        Dim sCa As String = ""
        Dim caTemp As String
        Dim bval As Boolean, bnum As Boolean

        Dim filterCC As String

        ' Compared with NodoCC, this builder emits PRE, only well-formed CA codes, ISTAT and a
        ' SedeComp derived from Matr, and it returns an empty element for a record whose
        ' TipoCessazione converts to 2.
        Try
            ' crea il nodo che ritorna l'XML
            xmlNodoCC = xmlPosContr.CreateNode(XmlNodeType.Element, "CaratteristicheContributive", "")

            ' prelva la Matr e legge dal file XML
            Dim strPath As String = If(String.IsNullOrEmpty(_percorsoAlternativo), AppDomain.CurrentDomain.BaseDirectory, _percorsoAlternativo)
            Dim dirFilePosContr As String = IO.Path.Combine(strPath, "CarContr")
            Dim filePosContr As String = IO.Path.Combine(dirFilePosContr, "CarContr.xml")

            If System.IO.File.Exists(filePosContr) Then
                xmlCarContr.Load(filePosContr)


                StringaPConn = ""
                filterCC = "//PosContributiva" & _
                   "[Matricola = " & LetteraleXPath(Matr) & " and " & _
                   "AnnoMese = " & LetteraleXPath(AnnoMese) & "]"

                xnPosContr = xmlCarContr.SelectSingleNode(filterCC)

                ' AndAlso keeps CInt from running when no record matched; a missing or non-numeric
                ' TipoCessazione throws and is re-raised by the Catch. A record with
                ' TipoCessazione 2 is treated like a missing one.
                If Not xnPosContr Is Nothing AndAlso CInt(xnPosContr.SelectSingleNode("TipoCessazione").InnerText) <> 2 Then

                    Dim xmlNodo As XmlNode = xnPosContr

                    ' prima parte del nodo ritornato (PCAzienda)
                    StringaPConn = ""

                    ' presenza nel mese per default SEMPRE presente
                    StringaPConn = StringaPConn & "<PRE>S</PRE>"

                    ' CSC 
                    StringaPConn = StringaPConn & "<CSC>" & xmlNodo.SelectSingleNode("CSC").InnerText & "</CSC>"

                    ' CA
                    sCa = xmlNodo.SelectSingleNode("StringaCA").InnerText
                    ' Here StringaCA is read without a Try, so a missing StringaCA element raises
                    ' an error through the Catch instead of giving an empty list.
                    If sCa <> "" Then

                        ' StringaCA holds the codes separated by commas, as the other nodes read
                        ' it, e.g. "1A,2B" gives 1A and 2B.
                        For Each caCodice As String In Split(sCa, ",")
                            caTemp = ""
                            ' Each code is trimmed and upper-cased before testing, so " 1a " is
                            ' checked and written as 1A.
                            caTemp = caCodice.Trim().ToUpper()

                            ' la CA viene aggiunta solo se composta da un numero seguito da una lettera
                            If (caTemp.Length = 2) Then
                                ' Only two-character codes are considered: bval starts True and is
                                ' cleared when the second character falls outside A–Z, and bnum
                                ' holds MyIsNumeric's verdict on the first character.
                                bval = True

                                ' primo carattere deve essere un numero
                                bnum = ut.MyIsNumeric(Mid(caTemp, 1, 1))

                                ' il secondo carattere deve essere una lettera maiuscola
                                If Mid(caTemp, 2, 1).ToUpper < "A" Or Mid(caTemp, 2, 1).ToUpper > "Z" Then bval = False

                                ' Codes failing either test are dropped without notice: "1A" is
                                ' kept, while "AB" (first character not numeric), "1_" (second not
                                ' a letter) and "12A" (length three) are not.
                                If bnum And bval Then
                                    StringaPConn = StringaPConn & "<CA>" & caTemp & "</CA>"
                                End If
                            End If
                        Next
                    End If

                    'ISTAT comune competente 
                    StringaPConn = StringaPConn + "<ISTAT>" + xmlNodo.SelectSingleNode("ISTAT").InnerText + "</ISTAT>"

                    ' Sede competente (inps sede 6 caratteri)
                    SedeZonale_num = xmlNodo.SelectSingleNode("SedeZonale").InnerText
                    ' SedeComp is built, not read: the first two characters of Matr followed by
                    ' SedeZonale formatted with at least two digits. Matr "1234567" with
                    ' SedeZonale "5" gives "1205". SedeZonale must convert to Integer, or the
                    ' implicit conversion above throws.
                    SedeComp_Str = Mid(Matr, 1, 2) + Format(SedeZonale_num, "00")
                    StringaPConn = StringaPConn + "<SedeComp>" + SedeComp_Str + "</SedeComp>"

                    ' end
                    xmlNodoCC.InnerXml = StringaPConn

                    ' rimozione oggetti
                    xmlNodo = Nothing

                End If
            End If

        Catch ex As Exception
            xmlNodoCC = Nothing
            Err.Raise(Err.Number, Err.Source, Err.Description, Err.HelpFile, Err.HelpContext)
        End Try

        NodoUniEMensCC = xmlNodoCC

    End Function

    ' torna il nodo CC dell'azienda (codice CSC e altro) nel mese evento 
    Public Function NodoUniEMensCCNew(Matr As String, AnnoMese As String) As XmlNode
        ' uso questa classe temporaneamente
        Dim ut As New INPSTOOLS.Utility
        ' Unlike NodoUniEMensCC, this builder keeps records with any TipoCessazione, copies CA
        ' codes unfiltered, reads SedeComp straight from SedeCompetente, and adds UO, CFAzienda,
        ' the three dates, TipoCessazione, the suspension flag, interruption periods and UP
        ' elements.
        Dim xmlCarContr As New XmlDocument
        Dim xmlPosContr As New XmlDocument
        Dim xmlNodoCC As XmlNode
        Dim xnPosContr As XmlNode

        Dim StringaPConn As String
        Dim sCa As String = ""
        Dim inz As Integer, inz2 As Integer
        Dim sDataIniz As String, sDataAttiv As String
        Dim inz3 As Integer
        Dim UP_LIST() As String

        Dim filterCC As String

        Try

            ' crea il nodo che ritorna l'XML
            xmlNodoCC = xmlPosContr.CreateNode(XmlNodeType.Element, "CaratteristicheContributive", "")

            ' prelva la Matr e legge dal file XML
            Dim strPath As String = If(String.IsNullOrEmpty(_percorsoAlternativo), AppDomain.CurrentDomain.BaseDirectory, _percorsoAlternativo)
            Dim dirFilePosContr As String = IO.Path.Combine(strPath, "CarContr")
            Dim filePosContr As String = IO.Path.Combine(dirFilePosContr, "CarContr.xml")
            Dim UO_LIST() As String


            If System.IO.File.Exists(filePosContr) Then

                xmlCarContr.Load(filePosContr)

                StringaPConn = ""

                filterCC = ""
                filterCC = "//PosContributiva" & _
                           "[Matricola = " & LetteraleXPath(Matr) & " and " & _
                           "AnnoMese = " & LetteraleXPath(AnnoMese) & "]"

                xnPosContr = xmlCarContr.SelectSingleNode(filterCC)

                ' No TipoCessazione filter here: every matching record produces a populated
                ' element.
                If Not xnPosContr Is Nothing Then

                    Dim xmlNodo As XmlNode = xnPosContr

                    ' prima parte del nodo ritornato (PCAzienda)
                    StringaPConn = ""

                    ' presenza nel mese per default SEMPRE presente
                    StringaPConn += "<PRE>S</PRE>"

                    ' CSC 
                    StringaPConn = StringaPConn & "<CSC>" & xmlNodo.SelectSingleNode("CSC").InnerText & "</CSC>"

                    ' CA

                    Try
                        ' A missing StringaCA is treated as an empty list.
                        sCa = xmlNodo.SelectSingleNode("StringaCA").InnerText.Trim()
                    Catch
                        sCa = ""
                    End Try


                    If sCa.Trim() <> "" Then

                        Dim arCa() As String
                        ' elaborazione dell'array di caratteristiche contributive
                        arCa = Split(sCa, ",")
                        ' elaborazione nodi
                        For inz = 0 To arCa.Length - 1
                            StringaPConn = StringaPConn & "<CA>" & arCa(inz) & "</CA>"
                        Next

                    End If
                    ' sede competente
                    StringaPConn = StringaPConn + "<SedeComp>" + xmlNodo.SelectSingleNode("SedeCompetente").InnerText + "</SedeComp>"

                    ' Unità Organizzativa
                    Dim ridistr As String = ""
                    Try
                        ridistr = xmlNodo.SelectSingleNode("RaccUL").InnerText.Trim()
                    Catch
                        ridistr = ""
                    End Try

                    ' RaccUL, when present and non-blank, is a comma-separated list; each item
                    ' becomes one UO element without per-item trimming, e.g. "A,B" gives
                    ' <UO>A</UO><UO>B</UO>, and a missing RaccUL yields no UO.
                    If ridistr.Trim() <> "" Then
                        UO_LIST = Split(ridistr, ",")
                        For inz2 = 0 To UO_LIST.Length - 1
                            StringaPConn = StringaPConn + "<UO>" + UO_LIST(inz2) + "</UO>"
                        Next
                    End If

                    'Codice fiscale ditta principale
                    StringaPConn = StringaPConn & "<CFAzienda>" & xmlNodo.SelectSingleNode("CodiceFiscaleAzienda").InnerText & "</CFAzienda>"

                    'end
                    'data aggiornamenti
                    sDataIniz = xmlNodo.SelectSingleNode("DataVariazioneStato").InnerText
                    ' Same date rule as in NodoCC: the value must pass IsDate under the current
                    ' culture and have a year after 1900, otherwise an empty element is written.
                    If IsDate(sDataIniz) Then
                        If Year(sDataIniz) > 1900 Then
                            StringaPConn = StringaPConn & "<Decorrenza>" & sDataIniz & "</Decorrenza>"
                        Else
                            StringaPConn = StringaPConn & "<Decorrenza />"
                        End If

                    Else
                        StringaPConn = StringaPConn & "<Decorrenza />"
                    End If

                    sDataAttiv = xmlNodo.SelectSingleNode("DataInizioAttivita").InnerText
                    If IsDate(sDataAttiv) Then
                        If Year(sDataAttiv) > 1900 Then
                            StringaPConn = StringaPConn & "<DataInizioAttivita>" & sDataAttiv & "</DataInizioAttivita>"
                        Else
                            StringaPConn = StringaPConn & "<DataInizioAttivita />"
                        End If

                    Else
                        StringaPConn = StringaPConn & "<DataInizioAttivita />"
                    End If


                    ' data prelievo carcont
                    If xmlNodo.SelectSingleNode("DataPrelievoCarContrPC") IsNot Nothing Then
                        Dim dataPrelievoCarContrPC As String = xmlNodo.SelectSingleNode("DataPrelievoCarContrPC").InnerText
                        If dataPrelievoCarContrPC IsNot Nothing Then
                            If IsDate(dataPrelievoCarContrPC) Then
                                If Year(dataPrelievoCarContrPC) > 1900 Then
                                    StringaPConn = StringaPConn & "<DataPrelievoCarContrPC>" & dataPrelievoCarContrPC & "</DataPrelievoCarContrPC>"
                                Else
                                    StringaPConn = StringaPConn & "<DataPrelievoCarContrPC />"
                                End If
                            Else
                                StringaPConn = StringaPConn & "<DataPrelievoCarContrPC />"
                            End If
                        End If
                    End If

                    ' tipo cessazione
                    StringaPConn = StringaPConn & "<TipoCessazione>" & xmlNodo.SelectSingleNode("TipoCessazione").InnerText & "</TipoCessazione>"

                    ' azienda sospesa nel periodo
                    StringaPConn = StringaPConn & "<AziendaSospesaNelPeriodo>" & xmlNodo.SelectSingleNode("PresenzaSospensioni").InnerText & "</AziendaSospesaNelPeriodo>"

                    ' periodi di interruzione
                    If Not String.IsNullOrEmpty(xmlNodo.SelectSingleNode("PeriodiInterruzione").InnerText) Then
                        ' Same four-field period format as in NodoCC; a period with fewer than
                        ' four fields throws and is re-raised.
                        Dim PeriodiInterruzione() As String = xmlNodo.SelectSingleNode("PeriodiInterruzione").InnerText.Split("|")
                        For Each periodo In PeriodiInterruzione
                            Dim periodoInterruzione() As String = periodo.Split(",")
                            StringaPConn = StringaPConn & "<PeriodoInterruzione" + _
                                                          " Inizio=""" + periodoInterruzione(0) + """" + _
                                                          " StatoIniziale=""" + periodoInterruzione(1) + """" + _
                                                          " Fine=""" + periodoInterruzione(2) + """" + _
                                                          " StatoFinale=""" + periodoInterruzione(3) + """/>"
                        Next
                    End If

                    ' Unità Produttive
                    Dim unitproduttive As String = ""
                    Try
                        unitproduttive = xmlNodo.SelectSingleNode("UnitaProduttive").InnerText.Trim()
                    Catch
                        unitproduttive = ""
                    End Try

                    ' UnitaProduttive items are trimmed one by one, unlike CA and UO, so "A, B"
                    ' gives <UP>A</UP><UP>B</UP>; a missing or blank element yields no UP at all.
                    If unitproduttive.Trim() <> "" Then
                        UP_LIST = Split(unitproduttive, ",")
                        For inz3 = 0 To UP_LIST.Length - 1
                            StringaPConn = StringaPConn + "<UP>" + Trim(UP_LIST(inz3)) + "</UP>"
                        Next
                    End If
                    'aggiorna stringa nodo
                    xmlNodoCC.InnerXml = StringaPConn

                    ' rimozione oggetti
                    xmlNodo = Nothing
                End If

            End If

        Catch ex As Exception
            xmlNodoCC = Nothing
            Err.Raise(Err.Number, Err.Source, Err.Description, Err.HelpFile, Err.HelpContext)
        End Try

        NodoUniEMensCCNew = xmlNodoCC

    End Function


    ' torna il nodo Posizione PA dell'azienda nel mese evento 
    Public Function NodoUniEMensListaPosPA(CFAzienda As String, PRGAZIENDA As String, AnnoMeseDenuncia As String) As XmlNode
        ' Looks up car_cont_pub under the first azienda whose codFiscEnteDich, codInpdapEnteDich
        ' and annoMeseDenuncia match, and renders it as DataSistema followed by one CodiceEnte
        ' element that nests one Controllo per controllo.
        Dim xmlCarContrPubblico As New XmlDocument()
        Dim xmlPosPubblico As New XmlDocument()
        Dim xnodoCCPub As XmlNode

        Try

            ' crea il nodo che ritorna l'XML
            xnodoCCPub = xmlPosPubblico.CreateNode(XmlNodeType.Element, "CaratteristicheContributivePubblico", "")

            ' prelva la Matr e legge dal file XML
            Dim strPath As String = If(String.IsNullOrEmpty(_percorsoAlternativo), AppDomain.CurrentDomain.BaseDirectory, _percorsoAlternativo)
            Dim dirFilePosContr As String = IO.Path.Combine(strPath, "CarContr_PosPA")
            Dim filePosContr As String = IO.Path.Combine(dirFilePosContr, "CarContr_PosPA.xml")
            Dim xnPosContrPubbl As XmlNode

            If File.Exists(filePosContr) Then
                xmlCarContrPubblico.Load(filePosContr)

                'filtro ricerca nodo
                Dim filterCCPubblico As String = ""

                ' Hyphens are removed so "1234-56" matches an annoMeseDenuncia stored as "123456";
                ' a Nothing argument throws here and is re-raised.
                If (AnnoMeseDenuncia.Contains("-")) Then
                    AnnoMeseDenuncia = AnnoMeseDenuncia.Replace("-", "")
                End If


                ' The XPath ends at car_cont_pub, so the selected node is that child of the
                ' matching azienda, not the azienda itself.
                filterCCPubblico = "//azienda[codFiscEnteDich=" & LetteraleXPath(CFAzienda) & " and codInpdapEnteDich=" & LetteraleXPath(PRGAZIENDA) & " and annoMeseDenuncia=" & LetteraleXPath(AnnoMeseDenuncia) & "]/car_cont_pub"
                xnPosContrPubbl = xmlCarContrPubblico.SelectSingleNode(filterCCPubblico)


                If Not xnPosContrPubbl Is Nothing Then

                    Dim xmlNodoCCPub As XmlNode = xnPosContrPubbl
                    Dim stringaCCPubblico As String = ""

                    ' data sistema
                    stringaCCPubblico = stringaCCPubblico & "<DataSistema>" & xmlNodoCCPub.SelectSingleNode("dataSistema").InnerText & "</DataSistema>"


                    ' cod. ente
                    stringaCCPubblico = stringaCCPubblico & _
                                        "<CodiceEnte " & _
                                        "tipoEnte='" & xmlNodoCCPub.SelectSingleNode("cod_ente/tipoEnte").InnerText & "' " & _
                                        "natGiur='" & xmlNodoCCPub.SelectSingleNode("cod_ente/idNaturaGiuridica").InnerText & "' " & _
                                        "classificazione='" & xmlNodoCCPub.SelectSingleNode("cod_ente/ancngCodClass").InnerText & "' " & _
                                        "descNaturaGiuridica='" & xmlNodoCCPub.SelectSingleNode("cod_ente/descNaturaGiuridica").InnerText & "' " & _
                                        "descClassificazione='" & xmlNodoCCPub.SelectSingleNode("cod_ente/descClassificazione").InnerText & "'>"
                    ' One Controllo element per controllo under cod_ente/controlli, its
                    ' TipoControllo and descTipoControllo attributes taken from the child elements
                    ' of the same names.
                    For Each xmlControllo As XmlNode In xmlNodoCCPub.SelectNodes("cod_ente/controlli/controllo")
                        stringaCCPubblico = stringaCCPubblico & _
                                            "<Controllo " & _
                                            "TipoControllo='" & xmlControllo.SelectSingleNode("tipoControllo").InnerText & "' " & _
                                            "descTipoControllo='" & xmlControllo.SelectSingleNode("descTipoControllo").InnerText & "'>"
                        ' Each attr gets its own Attributi wrapper holding Attributo, Codice,
                        ' DataInizio and DataFine, so a controllo with two attr yields two
                        ' Attributi siblings inside its Controllo.
                        For Each xmlAttributo As XmlNode In xmlControllo.SelectNodes("attrs/attr")
                            stringaCCPubblico = stringaCCPubblico & "<Attributi>"
                            stringaCCPubblico = stringaCCPubblico & "<Attributo>" & xmlAttributo.SelectSingleNode("attributo").InnerText & "</Attributo>"
                            stringaCCPubblico = stringaCCPubblico & "<Codice>" & xmlAttributo.SelectSingleNode("codice").InnerText & "</Codice>"
                            stringaCCPubblico = stringaCCPubblico & "<DataInizio>" & xmlAttributo.SelectSingleNode("dataInizio").InnerText & "</DataInizio>"
                            stringaCCPubblico = stringaCCPubblico & "<DataFine>" & xmlAttributo.SelectSingleNode("dataFine").InnerText & "</DataFine>"
                            stringaCCPubblico = stringaCCPubblico & "</Attributi>"
                        Next
                        stringaCCPubblico = stringaCCPubblico & "</Controllo>"
                    Next
                    stringaCCPubblico = stringaCCPubblico & "</CodiceEnte>"

                    ' CodiceEnte and Controllo attributes are quoted with apostrophes around raw
                    ' InnerText, so the string parses only if those values contain no apostrophe,
                    ' < or &; a parse failure surfaces at this assignment and is re-raised.
                    xnodoCCPub.InnerXml = stringaCCPubblico
                    ' rimozione oggetti
                    xmlNodoCCPub = Nothing
                End If

            End If
        Catch ex As Exception
            xnodoCCPub = Nothing
            Err.Raise(Err.Number, Err.Source, Err.Description, Err.HelpFile, Err.HelpContext)
        End Try

        Return xnodoCCPub

    End Function

    ' torna il nodo CC dell'azienda (codice CSC e altro) nel mese evento 
    Public Function NodoUniEMensPosPA(CFAzienda As String, PRGAZIENDA As String, AnnoMeseDenuncia As String, CFAziendaApp As String, PRGAZIENDAApp As String) As XmlNode
        ' Same rendering as NodoUniEMensListaPosPA, but the path descends from the matching
        ' azienda into enti/ente and selects the ente whose codFiscEnteDich and codInpdapEnteDich
        ' equal CFAziendaApp and PRGAZIENDAApp.
        Dim xmlCarContrPubblico As New XmlDocument()
        Dim xmlPosPubblico As New XmlDocument()
        Dim xnodoCCPub As XmlNode

        Try

            ' crea il nodo che ritorna l'XML
            xnodoCCPub = xmlPosPubblico.CreateNode(XmlNodeType.Element, "CaratteristicheContributivePubblico", "")

            ' prelva la Matr e legge dal file XML
            Dim strPath As String = If(String.IsNullOrEmpty(_percorsoAlternativo), AppDomain.CurrentDomain.BaseDirectory, _percorsoAlternativo)
            Dim dirFilePosContr As String = IO.Path.Combine(strPath, "CarContr_PosPA")
            Dim filePosContr As String = IO.Path.Combine(dirFilePosContr, "CarContr_PosPA.xml")
            Dim xnPosContrPubbl As XmlNode

            If File.Exists(filePosContr) Then
                xmlCarContrPubblico.Load(filePosContr)

                'filtro ricerca nodo
                Dim filterCCPubblico As String = ""

                If (AnnoMeseDenuncia.Contains("-")) Then
                    AnnoMeseDenuncia = AnnoMeseDenuncia.Replace("-", "")
                End If

                ' SelectSingleNode returns the first car_cont_pub in document order found under
                ' any azienda and ente that satisfy both predicates.
                filterCCPubblico = "//azienda[codFiscEnteDich=" & LetteraleXPath(CFAzienda) & " and codInpdapEnteDich=" & LetteraleXPath(PRGAZIENDA) & " and annoMeseDenuncia=" & LetteraleXPath(AnnoMeseDenuncia) & "]/enti/ente[codFiscEnteDich=" & LetteraleXPath(CFAziendaApp) & " and codInpdapEnteDich=" & LetteraleXPath(PRGAZIENDAApp) & "]/car_cont_pub"
                xnPosContrPubbl = xmlCarContrPubblico.SelectSingleNode(filterCCPubblico)


                If Not xnPosContrPubbl Is Nothing Then

                    Dim xmlNodoCCPub As XmlNode = xnPosContrPubbl
                    Dim stringaCCPubblico As String = ""

                    ' data sistema
                    stringaCCPubblico = stringaCCPubblico & "<DataSistema>" & xmlNodoCCPub.SelectSingleNode("dataSistema").InnerText & "</DataSistema>"


                    ' cod. ente
                    stringaCCPubblico = stringaCCPubblico & _
                                        "<CodiceEnte " & _
                                        "tipoEnte='" & xmlNodoCCPub.SelectSingleNode("cod_ente/tipoEnte").InnerText & "' " & _
                                        "natGiur='" & xmlNodoCCPub.SelectSingleNode("cod_ente/idNaturaGiuridica").InnerText & "' " & _
                                        "classificazione='" & xmlNodoCCPub.SelectSingleNode("cod_ente/ancngCodClass").InnerText & "' " & _
                                        "descNaturaGiuridica='" & xmlNodoCCPub.SelectSingleNode("cod_ente/descNaturaGiuridica").InnerText & "' " & _
                                        "descClassificazione='" & xmlNodoCCPub.SelectSingleNode("cod_ente/descClassificazione").InnerText & "'>"
                    For Each xmlControllo As XmlNode In xmlNodoCCPub.SelectNodes("cod_ente/controlli/controllo")
                        stringaCCPubblico = stringaCCPubblico & _
                                            "<Controllo " & _
                                            "TipoControllo='" & xmlControllo.SelectSingleNode("tipoControllo").InnerText & "' " & _
                                            "descTipoControllo='" & xmlControllo.SelectSingleNode("descTipoControllo").InnerText & "'>"
                        For Each xmlAttributo As XmlNode In xmlControllo.SelectNodes("attrs/attr")
                            stringaCCPubblico = stringaCCPubblico & "<Attributi>"
                            stringaCCPubblico = stringaCCPubblico & "<Attributo>" & xmlAttributo.SelectSingleNode("attributo").InnerText & "</Attributo>"
                            stringaCCPubblico = stringaCCPubblico & "<Codice>" & xmlAttributo.SelectSingleNode("codice").InnerText & "</Codice>"
                            stringaCCPubblico = stringaCCPubblico & "<DataInizio>" & xmlAttributo.SelectSingleNode("dataInizio").InnerText & "</DataInizio>"
                            stringaCCPubblico = stringaCCPubblico & "<DataFine>" & xmlAttributo.SelectSingleNode("dataFine").InnerText & "</DataFine>"
                            stringaCCPubblico = stringaCCPubblico & "</Attributi>"
                        Next
                        stringaCCPubblico = stringaCCPubblico & "</Controllo>"
                    Next
                    stringaCCPubblico = stringaCCPubblico & "</CodiceEnte>"

                    xnodoCCPub.InnerXml = stringaCCPubblico
                    ' rimozione oggetti
                    xmlNodoCCPub = Nothing
                End If

            End If
        Catch ex As Exception
            xnodoCCPub = Nothing
            Err.Raise(Err.Number, Err.Source, Err.Description, Err.HelpFile, Err.HelpContext)
        End Try

        Return xnodoCCPub
    End Function

    Private Function FormattaDataSchemaOUT(dataIN As String) As String
        CodeProfiler.Prof_StartMethod()
        Dim strData As String = String.Empty
        Try
            If Not String.IsNullOrEmpty(dataIN) Then
                ' Rearranges a ten-character value by position into year-month-day joined by
                ' hyphens, without checking separators or digits: "12/34/5678" becomes
                ' "5678-34-12". Nothing, empty or any other length gives an empty string, and
                ' errors are swallowed.
                If dataIN.Length = 10 Then
                    strData = dataIN.Substring(6, 4) + "-" + dataIN.Substring(3, 2) + "-" + dataIN.Substring(0, 2)

                End If
            End If
        Catch ex As Exception
        End Try
        CodeProfiler.Prof_EndMethod(String.Format("dataIN={0}", dataIN))
        Return strData
    End Function

    ' torna il nodo DMAG CC dell'azienda (codice riferimento Cida e altro) nel mese evento 
    Public Function NodoUniEMensCCDMAG(CIDA As String, AnnoMese As String) As XmlNode
        ' uso questa classe temporaneamente
        Dim ut As New INPSTOOLS.Utility
        Dim xmlDMAGCarContr As New XmlDocument
        Dim xmlPosDMAGContr As New XmlDocument
        Dim xmlNodoCC As XmlNode
        Dim xnPosDMAGContr As XmlNode

        Dim StringaPConn As String
        Dim filterCC As String

        Try

            ' crea il nodo che ritorna l'XML
            xmlNodoCC = xmlPosDMAGContr.CreateNode(XmlNodeType.Element, "CarContrDMAG", "")

            ' prelva la Matr e legge dal file XML
            Dim strPath As String = If(String.IsNullOrEmpty(_percorsoAlternativo), AppDomain.CurrentDomain.BaseDirectory, _percorsoAlternativo)
            Dim dirFilePosContr As String = IO.Path.Combine(strPath, "CarContr_DMAG")
            Dim filePosContr As String = IO.Path.Combine(dirFilePosContr, "CarContr_DMAG.xml")

            If System.IO.File.Exists(filePosContr) Then
                xmlDMAGCarContr.Load(filePosContr)

                filterCC = ""
                ' Matches on CIDA and AnnoMeseDenuncia only, after stripping '-' and '/' from
                ' AnnoMese ("1234-56" and "1234/56" both become "123456"); TipoRichiesta is not
                ' tested, so the first matching record of either kind is used.
                filterCC = "//PosDMAGCC" & _
                           "[CIDA = " & LetteraleXPath(CIDA) & " and " & _
                           "AnnoMeseDenuncia = " & LetteraleXPath(AnnoMese.Replace("-", "").Replace("/", "")) & "]"

                xnPosDMAGContr = xmlDMAGCarContr.SelectSingleNode(filterCC)

                If Not xnPosDMAGContr Is Nothing Then

                    Dim xmlNodo As XmlNode = xnPosDMAGContr

                    ' prima parte del nodo ritornato (PCAzienda)
                    StringaPConn = ""

                    ' esito e motivo errore
                    If xmlNodo.SelectSingleNode("Esito").InnerText <> "0" Then
                        ' Esito and MotivoErrore are written only when Esito's text is not exactly
                        ' "0"; a missing Esito element throws and is re-raised.
                        StringaPConn = StringaPConn & "<Esito>" & xmlNodo.SelectSingleNode("Esito").InnerText & "</Esito>"
                        StringaPConn = StringaPConn & "<MotivoErrore>" & xmlNodo.SelectSingleNode("MotivoErrore").InnerText & "</MotivoErrore>"
                    End If

                    ' These values are concatenated raw, whereas NodoUniEMensCCPosAgri passes its
                    ' values through ManageXmlNode; the tax code here is read from the
                    ' CodiceFiscale element.
                    StringaPConn = StringaPConn & "<CodiceFiscaleAzienda>" & xmlNodo.SelectSingleNode("CodiceFiscale").InnerText & "</CodiceFiscaleAzienda>"
                    StringaPConn = StringaPConn & "<CodiceIstatAzienda>" & xmlNodo.SelectSingleNode("CodiceISTATAzienda").InnerText & "</CodiceIstatAzienda>"
                    StringaPConn = StringaPConn & "<CodiceProgressivoAzienda>" & xmlNodo.SelectSingleNode("CodiceProgressivoAzienda").InnerText & "</CodiceProgressivoAzienda>"
                    StringaPConn = StringaPConn & "<TipoDitta1>" & xmlNodo.SelectSingleNode("TipoDitta1").InnerText & "</TipoDitta1>"
                    StringaPConn = StringaPConn & "<TipoDitta2>" & xmlNodo.SelectSingleNode("TipoDitta2").InnerText & "</TipoDitta2>"

                    xmlNodoCC.InnerXml = StringaPConn

                    ' rimozione oggetti
                    xmlNodo = Nothing

                End If
            End If

        Catch ex As Exception
            xmlNodoCC = Nothing
            Err.Raise(Err.Number, Err.Source, Err.Description, Err.HelpFile, Err.HelpContext)
        End Try

        NodoUniEMensCCDMAG = xmlNodoCC

    End Function

    ''' <summary>
    ''' Returns one element as text: &lt;elementName&gt; holding the escaped value of the
    ''' sourceElementName child (elementName by default), or &lt;elementName/&gt; when that child is
    ''' missing. A Cognome of "A&amp;B" gives &lt;Cognome&gt;A&amp;amp;B&lt;/Cognome&gt;, which
    ''' parses correctly later through InnerXml.
    ''' </summary>
    Private Function ManageXmlNode(sourceNode As XmlNode, elementName As String, Optional sourceElementName As String = Nothing) As String
        Dim xmlNode As String = String.Empty
        ' se il nome dell'elemento source non viene valorizzato allora viene messo uguale al nome dell'elemento target
        If sourceElementName Is Nothing Then
            sourceElementName = elementName
        End If
        Dim pulito As String
        If (sourceNode.SelectSingleNode(sourceElementName) IsNot Nothing) Then
            pulito = PulisciValoreNodo(sourceNode.SelectSingleNode(sourceElementName).InnerText)
            xmlNode = xmlNode + String.Format("<{0}>", elementName) + pulito + String.Format("</{0}>", elementName)
        Else
            xmlNode = xmlNode + String.Format("<{0}/>", elementName)
        End If
        Return xmlNode
    End Function

    Private Function PulisciValoreNodo(valore As String) As String
        Dim strBuf As StringBuilder = New StringBuilder()
        Using sw As New StringWriter(strBuf)
            Using xw As New XmlTextWriter(sw)
                ' XmlTextWriter.WriteString escapes markup characters such as &, < and > as it
                ' writes text content, and the builder is read before the writers are disposed.
                xw.WriteString(valore)
                Return strBuf.ToString()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Like ManageXmlNode, but a source value exactly equal to nullReferenceValue is also written
    ''' as an empty element: with "00", a TipoDitta2 of "00" gives &lt;TipoDitta2/&gt; while "01" is
    ''' written out. The comparison has no trimming, so " 00" is written out as well.
    ''' </summary>
    Private Function ManageXmlNodeWithNullValue(sourceNode As XmlNode, elementName As String, Optional sourceElementName As String = Nothing, Optional nullReferenceValue As String = "") As String
        Dim xmlNode As String = String.Empty
        ' se il nome dell'elemento source non viene valorizzato allora viene messo uguale al nome dell'elemento target
        If sourceElementName Is Nothing Then
            sourceElementName = elementName
        End If
        If (sourceNode.SelectSingleNode(sourceElementName) IsNot Nothing) Then
            If sourceNode.SelectSingleNode(sourceElementName).InnerText <> nullReferenceValue Then
                Dim pulito As String
                pulito = PulisciValoreNodo(sourceNode.SelectSingleNode(sourceElementName).InnerText)
                xmlNode = xmlNode + String.Format("<{0}>", elementName) + pulito + String.Format("</{0}>", elementName)
            Else
                xmlNode = xmlNode + String.Format("<{0}/>", elementName)
            End If
        Else
            xmlNode = xmlNode + String.Format("<{0}/>", elementName)
        End If
        Return xmlNode
    End Function

    ' torna il nodo CIDA dell'azienda (codice riferimento Cida e altro) nel mese evento Posizione 
    Public Function NodoUniEMensCCPosAgri(CIDA As String, AnnoMese As String, CodiceFiscaleAziendaDich As String) As XmlNode
        ' uso questa classe temporaneamente
        Dim ut As New INPSTOOLS.Utility
        Dim xmlDMAGCarContr As New XmlDocument
        Dim xmlPosDMAGContr As New XmlDocument
        Dim xmlNodoCC As XmlNode
        Dim xnPosDMAGContr As XmlNode

        Dim StringaPConn As String
        Dim filterCC As String

        Try

            ' crea il nodo che ritorna l'XML
            xmlNodoCC = xmlPosDMAGContr.CreateNode(XmlNodeType.Element, "CarContrPosAgri", "")

            ' prelva il parametro e legge dal file XML
            Dim strPath As String = If(String.IsNullOrEmpty(_percorsoAlternativo), AppDomain.CurrentDomain.BaseDirectory, _percorsoAlternativo)
            Dim dirFilePosContr As String = IO.Path.Combine(strPath, "CarContr_DMAG")
            Dim filePosContr As String = IO.Path.Combine(dirFilePosContr, "CarContr_DMAG.xml")

            If System.IO.File.Exists(filePosContr) Then
                xmlDMAGCarContr.Load(filePosContr)

                filterCC = ""
                ' Adds the given CodiceFiscaleAziendaDich and TipoRichiesta 'P' to the CIDA and
                ' stripped-month match; NodoUniEMensCCPosAgriSomm reads the same file with 'S'.
                filterCC = "//PosDMAGCC" & _
                           "[CIDA = " & LetteraleXPath(CIDA) & " and " & _
                           "AnnoMeseDenuncia = " & LetteraleXPath(AnnoMese.Replace("-", "").Replace("/", "")) & " and " & _
                           "CodiceFiscaleAziendaDich = " & LetteraleXPath(CodiceFiscaleAziendaDich) & " and " & _
                           "TipoRichiesta = 'P']"

                xnPosDMAGContr = xmlDMAGCarContr.SelectSingleNode(filterCC)

                If Not xnPosDMAGContr Is Nothing Then

                    Dim xmlNodo As XmlNode = xnPosDMAGContr

                    ' prima parte del nodo ritornato (PCAzienda)
                    StringaPConn = ""

                    ' esito e motivo errore
                    If xmlNodo.SelectSingleNode("Esito").InnerText <> "0" Then
                        ' Same Esito rule as NodoUniEMensCCDMAG, but the values go through
                        ' ManageXmlNode and are escaped.
                        StringaPConn += ManageXmlNode(xnPosDMAGContr, "Esito")
                        StringaPConn += ManageXmlNode(xnPosDMAGContr, "MotivoErrore")
                    End If

                    ' The output CodiceFiscaleAzienda is filled from the source
                    ' CodiceFiscaleAziendaDich element through the optional source name.
                    StringaPConn += ManageXmlNode(xnPosDMAGContr, "CodiceFiscaleAzienda", "CodiceFiscaleAziendaDich")
                    StringaPConn += ManageXmlNode(xnPosDMAGContr, "CodiceIstatAzienda")
                    StringaPConn += ManageXmlNode(xnPosDMAGContr, "CodiceProgressivoAzienda")
                    StringaPConn += ManageXmlNode(xnPosDMAGContr, "TipoDitta1")
                    ' A TipoDitta2 of exactly "00" is rendered as an empty element.
                    StringaPConn += ManageXmlNodeWithNullValue(xnPosDMAGContr, "TipoDitta2", nullReferenceValue:="00")
                    StringaPConn += ManageXmlNode(xnPosDMAGContr, "Cognome")
                    StringaPConn += ManageXmlNode(xnPosDMAGContr, "Nome")
                    ' The two list helpers called next return an empty string when their source
                    ' list is missing or empty, so ListaAzCod and ListaCodAg are then omitted
                    ' rather than written empty.
                    StringaPConn += ManageXmlNode(xnPosDMAGContr, "AziendaSomministratrice")

                    ' lista cida cod.riferimento dell'azienda somministratrice
                    StringaPConn += NodoUniEMensCCPosAgriListaCIDACod(xnPosDMAGContr)
                    ' lista cod.ag
                    StringaPConn += NodoUniEMensCCPosAgriListaCodAg(xnPosDMAGContr)

                    ' infoAnag
                    StringaPConn += "<InfoAnag>"
                    ' InfoAnag is always written and wraps nine elements, each empty when its
                    ' source is missing.
                    StringaPConn += ManageXmlNode(xnPosDMAGContr, "DenominazioneUrbanistica")
                    StringaPConn += ManageXmlNode(xnPosDMAGContr, "Indirizzo")
                    StringaPConn += ManageXmlNode(xnPosDMAGContr, "Civico")
                    StringaPConn += ManageXmlNode(xnPosDMAGContr, "Edificio")
                    StringaPConn += ManageXmlNode(xnPosDMAGContr, "Frazione")
                    StringaPConn += ManageXmlNode(xnPosDMAGContr, "CodiceIstatResidenza")
                    StringaPConn += ManageXmlNode(xnPosDMAGContr, "ProvinciaResidenza")
                    StringaPConn += ManageXmlNode(xnPosDMAGContr, "CAPResidenza")
                    StringaPConn += ManageXmlNode(xnPosDMAGContr, "ComuneResidenza")
                    StringaPConn += "</InfoAnag>"

                    ' Every fragment here was escaped by ManageXmlNode except the list items added
                    ' by the two list helpers, which insert them as read.
                    xmlNodoCC.InnerXml = StringaPConn

                    ' rimozione oggetti
                    xmlNodo = Nothing
                End If
            End If

        Catch ex As Exception
            xmlNodoCC = Nothing
            Err.Raise(Err.Number, Err.Source, Err.Description, Err.HelpFile, Err.HelpContext)
        End Try

        NodoUniEMensCCPosAgri = xmlNodoCC

    End Function

    ''' <summary>
    ''' Reads ListaCIDACod as comma-separated pairs: even positions hold the value written as CFCod
    ''' and odd positions the value written as CidaCod, with CidaCod placed first inside each AzCod.
    ''' </summary>
    Private Function NodoUniEMensCCPosAgriListaCIDACod(sourceNode As XmlNode) As String
        Dim listaCIDACodNodeName As String = "ListaCIDACod"
        Dim xmlNode As String = String.Empty
        xmlNode = "<ListaAzCod>"
        If (sourceNode.SelectSingleNode(listaCIDACodNodeName) IsNot Nothing) Then
            Dim listaCIDACod As String = sourceNode.SelectSingleNode(listaCIDACodNodeName).InnerText
            ' FixInput removes one leading and one trailing comma, so ",A,B," splits into just A
            ' and B.
            listaCIDACod = FixInput(listaCIDACod)
            If Not String.IsNullOrEmpty(listaCIDACod) Then
                Dim lista() As String = listaCIDACod.Split(",")
                ' Steps by two: "A,B,C,D" gives
                ' <AzCod><CidaCod>B</CidaCod><CFCod>A</CFCod></AzCod><AzCod><CidaCod>D</CidaCod><CFCod>C</CFCod></AzCod>.
                ' An odd item count makes lista(i + 1) go out of range on the last pass, and the
                ' caller's Catch re-raises it.
                For i As Integer = 0 To lista.Length - 1 Step 2
                    xmlNode = xmlNode + "<AzCod>"
                    xmlNode = xmlNode + String.Format("<CidaCod>{0}</CidaCod>", lista(i + 1))
                    xmlNode = xmlNode + String.Format("<CFCod>{0}</CFCod>", lista(i))
                    xmlNode = xmlNode + "</AzCod>"
                Next
            End If
        End If
        xmlNode = xmlNode + "</ListaAzCod>"
        ' An empty wrapper comes back as an empty string so that the caller omits the element
        ' entirely.
        Return If(xmlNode = "<ListaAzCod></ListaAzCod>", String.Empty, xmlNode)
    End Function

    ''' <summary>
    ''' Each comma-separated item of ListaCodAg becomes one CodAg in source order, without trimming:
    ''' "X,Y" gives
    ''' &lt;ListaCodAg&gt;&lt;CodAg&gt;X&lt;/CodAg&gt;&lt;CodAg&gt;Y&lt;/CodAg&gt;&lt;/ListaCodAg&gt;.
    ''' </summary>
    Private Function NodoUniEMensCCPosAgriListaCodAg(sourceNode As XmlNode) As String
        Dim listaCodAgNodeName As String = "ListaCodAg"
        Dim xmlNode As String = String.Empty
        xmlNode = "<ListaCodAg>"
        If (sourceNode.SelectSingleNode(listaCodAgNodeName) IsNot Nothing) Then
            Dim listaCodAg As String = sourceNode.SelectSingleNode(listaCodAgNodeName).InnerText
            listaCodAg = FixInput(listaCodAg)
            If Not String.IsNullOrEmpty(listaCodAg) Then
                Dim lista() As String = listaCodAg.Split(",")
                For i As Integer = 0 To lista.Length - 1
                    xmlNode = xmlNode + String.Format("<CodAg>{0}</CodAg>", lista(i))
                Next
            End If
        End If
        xmlNode = xmlNode + "</ListaCodAg>"
        Return If(xmlNode = "<ListaCodAg></ListaCodAg>", String.Empty, xmlNode)
    End Function

    ''' <summary>
    ''' Trims whitespace and removes at most one comma at each end: ",A,B," becomes "A,B", but ",,A"
    ''' becomes ",A", whose split still begins with an empty item. Nothing and empty input come back
    ''' unchanged.
    ''' </summary>
    Private Function FixInput(input As String) As String
        If Not String.IsNullOrEmpty(input) Then
            input = input.Trim()
            If input.StartsWith(",") Then
                input = input.Substring(1)
            End If
            If input.EndsWith(",") Then
                input = input.Substring(0, input.Length - 1)
            End If
        End If
        Return input
    End Function

    ' torna il nodo CIDA dell'azienda (codice riferimento Cida e altro) nel mese evento Posizione 
    Public Function NodoUniEMensCCPosAgriSomm(CIDA As String, AnnoMese As String, CodiceFiscaleAziendaSommDich As String) As XmlNode
        ' uso questa classe temporaneamente
        Dim ut As New INPSTOOLS.Utility
        Dim xmlDMAGCarContr As New XmlDocument
        Dim xmlPosDMAGContr As New XmlDocument
        Dim xmlNodoCC As XmlNode
        Dim xnPosDMAGContr As XmlNode

        Dim StringaPConn As String
        Dim filterCC As String

        Try

            ' crea il nodo che ritorna l'XML
            xmlNodoCC = xmlPosDMAGContr.CreateNode(XmlNodeType.Element, "CarContrPosAgriSomm", "")

            ' prelva il parametro e legge dal file XML
            Dim strPath As String = If(String.IsNullOrEmpty(_percorsoAlternativo), AppDomain.CurrentDomain.BaseDirectory, _percorsoAlternativo)
            Dim dirFilePosContr As String = IO.Path.Combine(strPath, "CarContr_DMAG")
            Dim filePosContr As String = IO.Path.Combine(dirFilePosContr, "CarContr_DMAG.xml")

            If System.IO.File.Exists(filePosContr) Then
                xmlDMAGCarContr.Load(filePosContr)

                filterCC = ""
                ' Selects the TipoRichiesta 'S' record, comparing CodiceFiscaleAziendaDich with
                ' CodiceFiscaleAziendaSommDich; the output carries that record's *Somm elements,
                ' each written empty when missing.
                filterCC = "//PosDMAGCC" & _
                           "[CIDA = " & LetteraleXPath(CIDA) & " and " & _
                           "AnnoMeseDenuncia = " & LetteraleXPath(AnnoMese.Replace("-", "").Replace("/", "")) & " and " & _
                           "CodiceFiscaleAziendaDich = " & LetteraleXPath(CodiceFiscaleAziendaSommDich) & " and " & _
                           "TipoRichiesta = 'S']"

                xnPosDMAGContr = xmlDMAGCarContr.SelectSingleNode(filterCC)

                If Not xnPosDMAGContr Is Nothing Then

                    Dim xmlNodo As XmlNode = xnPosDMAGContr

                    ' prima parte del nodo ritornato (PCAzienda)
                    StringaPConn = ""

                    ' esito e motivo errore
                    If xmlNodo.SelectSingleNode("Esito").InnerText <> "0" Then
                        StringaPConn += ManageXmlNode(xnPosDMAGContr, "Esito")
                        StringaPConn += ManageXmlNode(xnPosDMAGContr, "MotivoErrore")
                    End If

                    StringaPConn += ManageXmlNode(xnPosDMAGContr, "CodiceFiscaleAziendaSomm")
                    StringaPConn += ManageXmlNode(xnPosDMAGContr, "CodiceIstatAziendaSomm")
                    StringaPConn += ManageXmlNode(xnPosDMAGContr, "CodiceProgressivoAziendaSomm")
                    StringaPConn += ManageXmlNode(xnPosDMAGContr, "TipoDitta1Somm")
                    StringaPConn += ManageXmlNode(xnPosDMAGContr, "TipoDitta2Somm")

                    xmlNodoCC.InnerXml = StringaPConn

                    ' rimozione oggetti
                    xmlNodo = Nothing

                End If
            End If

        Catch ex As Exception
            xmlNodoCC = Nothing
            Err.Raise(Err.Number, Err.Source, Err.Description, Err.HelpFile, Err.HelpContext)
        End Try

        NodoUniEMensCCPosAgriSomm = xmlNodoCC

    End Function


    ' torna data e ora correnti (anno-mese-giornoTora:minuti:secondi)
    Public Function DataOra() As String
        ' The "s" format gives the sortable pattern yyyy-MM-ddTHH:mm:ss from local time, with no
        ' time-zone offset and no fractional seconds.
        CodeProfiler.Prof_StartMethod()
        Dim Data As String = ""
        Dim oggi As DateTime = DateTime.Now

        ' formatta la data corrente

        Data = oggi.ToString("s")

        CodeProfiler.Prof_EndMethod("")
        Return Data

    End Function

#End Region

#Region "Tabella dei controlli"

    ' torna numero di giorni in un mese (yyyy-MM)
    Public Function GiorniMese(AnnoMese As String) As Integer
        ' Accepts only seven-character input, with the year taken from characters 1–4 and the
        ' month from 6–7: "1234-02" gives DaysInMonth(1234, 2) = 28. Any other length returns 0; a
        ' month outside 1–12 makes DaysInMonth throw, and non-digits fail the Integer conversion.
        CodeProfiler.Prof_StartMethod()
        Dim AA As Integer
        Dim MM As Integer
        Dim GG_Mese As Integer

        If Len(AnnoMese) = 7 Then
            AA = Mid(AnnoMese, 1, 4)
            MM = Mid(AnnoMese, 6, 2)
            GG_Mese = DateTime.DaysInMonth(AA, MM)
        End If

        CodeProfiler.Prof_EndMethod(String.Format("AnnoMese={0}", AnnoMese))
        Return GG_Mese

    End Function

    ' torna ultimi sei caratteri da yyyy-MM
    Public Function AnnoMese(sAnnoMese As String) As String
        ' No length check: characters 1–4 and 6–7 are joined, so "1234-56" gives "123456", and
        ' shorter input gives whatever characters exist.
        CodeProfiler.Prof_StartMethod()
        Dim rs As String = Mid(sAnnoMese, 1, 4) + Mid(sAnnoMese, 6, 2)
        CodeProfiler.Prof_EndMethod(String.Format("sAnnoMese={0}", sAnnoMese))
        Return rs
    End Function

    ' torna anno mese precedente
    Public Function AnnoMesePrecedente(sAnnoMese As String) As String
        CodeProfiler.Prof_StartMethod()
        Dim rs As String
        Dim AA As String
        Dim MM As String

        ' Seven-character input only, otherwise an empty string. January rolls back to December of
        ' the previous year ("1234-01" becomes "1233-12"); other months subtract one and are
        ' padded again with Format "00" ("1234-10" becomes "1234-09").
        If Len(sAnnoMese) = 7 Then
            AA = Left(sAnnoMese, 4)
            MM = Right(sAnnoMese, 2)

            If MM = "01" Then
                AA = CInt(AA) - 1
                MM = "12"
            Else
                MM = Format(CInt(MM) - 1, "00")
            End If
            rs = AA + "-" + MM
        Else
            rs = ""
        End If
        CodeProfiler.Prof_EndMethod(String.Format("sAnnoMese={0}", sAnnoMese))
        Return rs

    End Function

    ' torna anno mese successivo
    Public Function AnnoMeseSuccessivo(sAnnoMese As String) As String
        CodeProfiler.Prof_StartMethod()
        Dim rs As String
        Dim AA As String
        Dim MM As String

        ' December rolls over to January of the next year ("1234-12" becomes "1235-01"); other
        ' months add one and are padded again ("1234-09" becomes "1234-10"). Input that is not
        ' seven characters long gives an empty string.
        If Len(sAnnoMese) = 7 Then
            AA = Left(sAnnoMese, 4)
            MM = Right(sAnnoMese, 2)

            If MM = "12" Then
                AA = CInt(AA) + 1
                MM = "01"
            Else
                MM = Format(CInt(MM) + 1, "00")
            End If
            rs = AA + "-" + MM
        Else
            rs = ""
        End If
        CodeProfiler.Prof_EndMethod(String.Format("sAnnoMese={0}", sAnnoMese))
        Return rs

    End Function

    ' torna l'anno dall'anno-mese denuncia
    Public Function AnnoDenuncia(AnnoMese As String) As Integer
        CodeProfiler.Prof_StartMethod()
        Dim rs As Integer
        Dim AA As Integer
        Dim MM As Integer

        ' For seven-character input, returns characters 1–4 as an Integer ("1234-56" gives 1234),
        ' otherwise 0; the month part is converted as well, so a non-numeric month also throws.
        If Len(AnnoMese) = 7 Then
            AA = Mid(AnnoMese, 1, 4)
            MM = Mid(AnnoMese, 6, 2)

            ' ritorna solo AA
            rs = AA
        End If
        CodeProfiler.Prof_EndMethod(String.Format("AnnoMese={0}", AnnoMese))
        Return rs

    End Function

    ' torna il mese dall'anno-mese denuncia
    Public Function MeseDenuncia(AnnoMese As String) As Integer
        CodeProfiler.Prof_StartMethod()
        Dim rs As Integer

        If Len(AnnoMese) = 7 Then
            ' For seven-character input, returns the last two characters as an Integer ("1234-05"
            ' gives 5), otherwise 0.
            rs = Right(AnnoMese, 2)
        End If
        CodeProfiler.Prof_EndMethod(String.Format("AnnoMese={0}", AnnoMese))
        Return rs

    End Function

    ' riporta Data in formato AnnoMeseGiorno
    Public Function AnnoMeseGiorno(Data As String) As Integer
        CodeProfiler.Prof_StartMethod()
        Dim rs As Integer = 0

        ' The result depends only on length. Ten characters keep positions 1–4, 6–7 and 9–10
        ' ("1234-56-78" gives 12345678); seven keep positions 3–4 and the last two ("1234-56"
        ' gives 3456); any other length returns 0. The joined text becomes an Integer, so leading
        ' zeros are lost and non-digits throw.
        Select Case Len(Data)
            Case 10  ' estrae AAAAMMGG
                rs = Left(Data, 4) & Mid(Data, 6, 2) & Right(Data, 2)
            Case 7 ' estrae MMGG
                rs = Mid(Data, 3, 2) & Right(Data, 2)
        End Select
        CodeProfiler.Prof_EndMethod(String.Format("Data={0}", Data))
        Return rs

    End Function

    ' torna il nodo XML per l'aliquote CODICE UFFICIO DI RIFERIMENTO (QB)
    Public Function NodoCodUffQB(cod As String, AnnoMese As String) As XmlNode
        CodeProfiler.Prof_StartMethod()
        Dim Dal As Date
        Dim AA As Integer
        Dim MM As Integer

        If AnnoMese <> "" Then
            AA = AnnoDenuncia(AnnoMese)
            MM = MeseDenuncia(AnnoMese)
            ' The date is the text "01/" & month & "/" & year converted with the current culture:
            ' "1234-05" yields "01/5/1234", read as the first of the month only under
            ' day/month/year ordering. AnnoMese that is not seven characters gives "01/0/0", whose
            ' conversion throws here, outside the Try.
            Dal = "01" & "/" & MM & "/" & AA
        Else
            ' An empty AnnoMese uses the current date and time instead of a first-of-month date.
            Dal = Now
        End If

        Try
            ' The lookup happens in m_GC; its errors are re-raised through Err.Raise as in the
            ' node builders.
            NodoCodUffQB = m_GC.NodoCodUffQB(cod, Dal)
        Catch ex As Exception
            NodoCodUffQB = Nothing
            Err.Raise(Err.Number, Err.Source, Err.Description, Err.HelpFile, Err.HelpContext)
        End Try
        CodeProfiler.Prof_EndMethod(String.Format("cod={0} AnnoMese={1}", cod, AnnoMese))
    End Function
    ' torna la stringa per l'aliquote CODICE UFFICIO DI RIFERIMENTO (QB)
    Public Function StringaCodUffQB(cod As String, AnnoMese As String) As String
        ' Same date construction as NodoCodUffQB, returning m_GC's string form; the function name
        ' carries the result and starts as an empty string.
        CodeProfiler.Prof_StartMethod()
        Dim Dal As Date
        Dim AA As Integer
        Dim MM As Integer

        StringaCodUffQB = ""

        If AnnoMese <> "" Then
            AA = AnnoDenuncia(AnnoMese)
            MM = MeseDenuncia(AnnoMese)
            Dal = "01" & "/" & MM & "/" & AA
        Else
            Dal = Now
        End If

        Try
            StringaCodUffQB = m_GC.StringaCodUffQB(cod, Dal)
        Catch ex As Exception
            StringaCodUffQB = ""
            Err.Raise(Err.Number, Err.Source, Err.Description, Err.HelpFile, Err.HelpContext)
        End Try
        CodeProfiler.Prof_EndMethod(String.Format("cod={0} AnnoMese={1}", cod, AnnoMese))
    End Function
    ' torna il nodo XML per l'aliquote CODICE UFFICIO DI RIFERIMENTO (QD)
    Public Function NodoCodUffQD(cod As String, AnnoMese As String) As XmlNode
        ' QD counterpart of NodoCodUffQB with identical date handling.
        CodeProfiler.Prof_StartMethod()
        Dim Dal As Date
        Dim AA As Integer
        Dim MM As Integer

        If AnnoMese <> "" Then
            AA = AnnoDenuncia(AnnoMese)
            MM = MeseDenuncia(AnnoMese)
            Dal = "01" & "/" & MM & "/" & AA
        Else
            Dal = Now
        End If

        Try
            NodoCodUffQD = m_GC.NodoCodUffQD(cod, Dal)

        Catch ex As Exception
            NodoCodUffQD = Nothing
            Err.Raise(Err.Number, Err.Source, Err.Description, Err.HelpFile, Err.HelpContext)
        End Try
        CodeProfiler.Prof_EndMethod(String.Format("cod={0} AnnoMese={1}", cod, AnnoMese))

    End Function

    ''' <summary>
    ''' String form of NodoCodUffQD, with the same date rules.
    ''' </summary>
    Public Function StringaCodUffQD(cod As String, AnnoMese As String) As String
        CodeProfiler.Prof_StartMethod()
        Dim Dal As Date
        Dim AA As Integer
        Dim MM As Integer
        StringaCodUffQD = ""

        If AnnoMese <> "" Then
            AA = AnnoDenuncia(AnnoMese)
            MM = MeseDenuncia(AnnoMese)
            Dal = "01" & "/" & MM & "/" & AA
        Else
            Dal = Now
        End If

        Try
            StringaCodUffQD = m_GC.StringaCodUffQD(cod, Dal)

        Catch ex As Exception
            StringaCodUffQD = ""
            Err.Raise(Err.Number, Err.Source, Err.Description, Err.HelpFile, Err.HelpContext)
        End Try
        CodeProfiler.Prof_EndMethod(String.Format("cod={0} AnnoMese={1}", cod, AnnoMese))

    End Function

    ' torna vero se il codice CSC esiste in tabella
    Public Function EsisteCSC(csc As String) As Boolean
        ' Forwards to m_GC.EsisteCSC without any date; errors are re-raised.
        CodeProfiler.Prof_StartMethod()
        Try
            EsisteCSC = m_GC.EsisteCSC(csc)
        Catch ex As Exception
            EsisteCSC = False
            Err.Raise(Err.Number, Err.Source, Err.Description, Err.HelpFile, Err.HelpContext)
        End Try
        CodeProfiler.Prof_EndMethod(String.Format("csc={0}", csc))
    End Function

    ' torna vero se le due CA sono compatibili nella decorrenza
    Public Function CompatibilitaCACA(ca As String, ca1 As String, AnnoMese As String) As Boolean
        CodeProfiler.Prof_StartMethod()
        Dim Dal As Date
        Dim AA As Integer
        Dim MM As Integer

        If AnnoMese <> "" Then
            AA = AnnoDenuncia(AnnoMese)
            MM = MeseDenuncia(AnnoMese)
            Dal = "01" & "/" & MM & "/" & AA
        Else
            Dal = Now
        End If

        Try
            ' The same first-of-month date is passed twice, as both bounds given to
            ' m_GC.CompatibilitaCACA.
            CompatibilitaCACA = m_GC.CompatibilitaCACA(ca, ca1, Dal, Dal)
        Catch ex As Exception
            CompatibilitaCACA = False
            Err.Raise(Err.Number, Err.Source, Err.Description, Err.HelpFile, Err.HelpContext)
        End Try
        CodeProfiler.Prof_EndMethod(String.Format("ca={0} ca1={1} AnnoMese={2}", ca, ca1, AnnoMese))
    End Function

    ' torna vero se CA e CSC sono compatibili nella decorrenza
    Public Function CompatibilitaCACSC(ca As String, csc As String, AnnoMese As String) As Boolean
        CodeProfiler.Prof_StartMethod()
        Dim data As Date
        Dim AA As Integer
        Dim MM As Integer

        If AnnoMese <> "" Then
            AA = AnnoDenuncia(AnnoMese)
            MM = MeseDenuncia(AnnoMese)
            data = "01" & "/" & MM & "/" & AA
        Else
            data = Now
        End If

        Try
            ' As in CompatibilitaCACA, one date serves as both bounds.
            CompatibilitaCACSC = m_GC.CompatibilitaCACSC(ca, csc, data, data)
        Catch ex As Exception
            CompatibilitaCACSC = False
            Err.Raise(Err.Number, Err.Source, Err.Description, Err.HelpFile, Err.HelpContext)
        End Try
        CodeProfiler.Prof_EndMethod(String.Format("ca={0} csc={1} AnnoMese={2}", ca, csc, AnnoMese))
    End Function

    ' torna vero se una CA è valida nella decorrenza
    Public Function EsisteCA(ca As String, annomese As String) As Boolean
        CodeProfiler.Prof_StartMethod()
        Dim PosDate As Date
        Dim AA As Integer
        Dim MM As Integer

        If annomese <> "" Then
            AA = AnnoDenuncia(annomese)
            MM = MeseDenuncia(annomese)
            PosDate = "01" & "/" & MM & "/" & AA
        Else
            PosDate = Now
        End If

        Try
            ' One date again serves as both bounds given to m_GC.EsisteCA.
            EsisteCA = m_GC.EsisteCA(ca, PosDate, PosDate)
        Catch ex As Exception
            EsisteCA = False
            Err.Raise(Err.Number, Err.Source, Err.Description, Err.HelpFile, Err.HelpContext)
        End Try
        CodeProfiler.Prof_EndMethod(String.Format("ca={0} AnnoMese={1}", ca, annomese))
    End Function

    Public Function ValiditaCodice(tipoCodice As String, codice As String, annomese As String, Optional attributo As String = "") As Integer
        CodeProfiler.Prof_StartMethod()
        Try
            ' Passes annomese and attributo through unconverted; unlike the date-based checks
            ' above, no first-of-month date is built.
            ValiditaCodice = m_GC.ValiditaCodice(tipoCodice, codice, annomese, attributo)
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description, Err.HelpFile, Err.HelpContext)
        End Try
        CodeProfiler.Prof_EndMethod(String.Format("tipoCodice={0} codice={1} annomese={2} attributo={3}", tipoCodice, codice, annomese, attributo))
    End Function

    Public Function ValiditaCodiceNew(tipoCodice As String, codice As String, annomese As String, Optional attributo As String = "") As Integer
        CodeProfiler.Prof_StartMethod()
        ' Calls GestoreControlliNew at type level rather than through m_GC, with no Try, so its
        ' exceptions propagate as thrown and it still works after Dispose.
        Dim res = GestoreControlliNew.ValiditaCodice(tipoCodice, codice, annomese, attributo)
        CodeProfiler.Prof_EndMethod(String.Format("tipoCodice={0} codice={1} annomese={2} attributo={3}", tipoCodice, codice, annomese, attributo))
        Return res
    End Function


    Public Function ValiditaCodice2(tipoCodice As String, codice As String, Optional attributo As String = "") As Integer
        CodeProfiler.Prof_StartMethod()
        Try
            ' Takes no year-month, so no period reaches m_GC.ValiditaCodice2.
            ValiditaCodice2 = m_GC.ValiditaCodice2(tipoCodice, codice, attributo)
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description, Err.HelpFile, Err.HelpContext)
        End Try
        CodeProfiler.Prof_EndMethod(String.Format("tipoCodice={0} codice={1} attributo={2}", tipoCodice, codice, attributo))

    End Function
#End Region

#End Region

#Region "DISPOSE"

    ''' <summary>
    ''' Dispose only drops the references to the two helpers and calls nothing on them. Afterwards
    ''' the wrappers routed through m_GC or m_GS throw NullReferenceException, while the
    ''' GestoreControlliNew wrappers, CompatibilitaMaternita and the file-based Nodo builders keep
    ''' working.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If m_GC IsNot Nothing Then
            m_GC = Nothing
        End If
        If m_GS IsNot Nothing Then
            m_GS = Nothing
        End If
    End Sub

#End Region

#Region "NODI MOD OBB"

    '********************* Inail ordinario ************

    ' torna il nodo CC dell'azienda (solo codice CSC e caratteristiche ) nel mese evento 
    Public Function NodoEMensCCNew(Matr As String, AnnoMese As String) As XmlNode
        ' The smallest of the CarContr builders, giving only CSC and the unfiltered CA list; like
        ' NodoUniEMensCC, it skips records whose TipoCessazione converts to 2.
        Dim xmlCarContr As New XmlDocument
        Dim xmlPosContr As New XmlDocument
        Dim xmlNodoCC As XmlNode
        Dim xnPosContr As XmlNode

        Dim StringaPConn As String
        Dim sCa As String
        Dim inz As Integer

        Dim filterCC As String

        Try
            ' crea il nodo che ritorna l'XML
            xmlNodoCC = xmlPosContr.CreateNode(XmlNodeType.Element, "CaratteristicheContributive", "")

            ' prelva la Matr e legge dal file XML
            Dim strPath As String = If(String.IsNullOrEmpty(_percorsoAlternativo), AppDomain.CurrentDomain.BaseDirectory, _percorsoAlternativo)
            Dim dirFilePosContr As String = IO.Path.Combine(strPath, "CarContr")
            Dim filePosContr As String = IO.Path.Combine(dirFilePosContr, "CarContr.xml")

            If System.IO.File.Exists(filePosContr) Then
                xmlCarContr.Load(filePosContr)

                filterCC = "//PosContributiva" & _
                           "[Matricola = " & LetteraleXPath(Matr) & " and " & _
                           "AnnoMese = " & LetteraleXPath(AnnoMese) & "]"

                xnPosContr = xmlCarContr.SelectSingleNode(filterCC)

                ' AndAlso stops CInt from running when no record matched; a missing or non-numeric
                ' TipoCessazione throws and is re-raised.
                If Not xnPosContr Is Nothing AndAlso CInt(xnPosContr.SelectSingleNode("TipoCessazione").InnerText) <> 2 Then

                    Dim xmlNodo As XmlNode = xnPosContr

                    ' prima parte del nodo ritornato (PCAzienda)
                    StringaPConn = ""

                    ' CSC
                    StringaPConn = StringaPConn & "<CSC>" & xmlNodo.SelectSingleNode("CSC").InnerText & "</CSC>"

                    ' CA

                    Try
                        sCa = xmlNodo.SelectSingleNode("StringaCA").InnerText.Trim()
                    Catch
                        sCa = ""
                    End Try


                    If sCa.Trim() <> "" Then

                        Dim arCa() As String
                        ' elaborazione dell'array di caratteristiche contributive
                        arCa = Split(sCa, ",")
                        ' elaborazione nodi
                        For inz = 0 To arCa.Length - 1
                            ' CA items are copied as split and untrimmed: "1A,2B" gives two CA
                            ' elements.
                            StringaPConn = StringaPConn & "<CA>" & arCa(inz) & "</CA>"
                        Next

                    End If

                    ' end
                    xmlNodoCC.InnerXml = StringaPConn

                    ' rimozione oggetti
                    xmlNodo = Nothing
                End If

            End If

        Catch ex As Exception
            xmlNodoCC = Nothing
            Err.Raise(Err.Number, Err.Source, Err.Description, Err.HelpFile, Err.HelpContext)
        End Try

        ' Returns the element, left empty when the file is missing, no record matched, or
        ' TipoCessazione was 2.
        NodoEMensCCNew = xmlNodoCC

    End Function

#End Region

End Class
