Imports System.Xml

''' <summary>
''' Table checks on the coded tables of Controlli\XML\Codici.xml, which GestoreControlliNew loads:
''' it keeps no tables of its own. Each check looks up one code in one table under an ASCENDENTE
''' made of the other keys joined with "|", and holds when ValiditaCodice answers 0. A check with
''' a date asks for that date's month (yyyyMM), one without asks ValiditaCodice2.
''' </summary>
Public Class GestoreControlli

    ''' <summary>
    ''' Loads the tables of the folder through GestoreControlliNew.Init. Nothing or an empty string
    ''' falls back as GestoreControlliNew does.
    ''' </summary>
    Public Shared Sub ImpostaPercorsoAlternativo(percorsoAlternativo As String)
        GestoreControlliNew.Init(percorsoAlternativo)
    End Sub

    ' 0 valido nel mese (aaaamm), 1 presente ma non valido, 9 non presente
    Public Function ValiditaCodice(tipoCodice As String, codice As String, annomese As String, Optional attributo As String = "") As Integer
        Return GestoreControlliNew.ValiditaCodice(tipoCodice, codice, annomese, attributo)
    End Function

    ' come ValiditaCodice senza mese
    Public Function ValiditaCodice2(tipoCodice As String, codice As String, Optional attributo As String = "") As Integer
        Return GestoreControlliNew.ValiditaCodice(tipoCodice, codice, "", attributo)
    End Function

    ' mese aaaamm della data
    Private Function AnnoMese(data As Date) As String
        Return Format(data, "yyyyMM")
    End Function

    ' CSC delle caratteristiche contributive: il nodo oppure il suo OuterXml o InnerXml
    Private Function CSC(strCC As Object) As String
        If TypeOf strCC Is XmlNode Then strCC = CType(strCC, XmlNode).OuterXml
        Dim doc As New XmlDocument
        doc.LoadXml("<CC>" & strCC & "</CC>")
        Dim nodo As XmlNode = doc.SelectSingleNode("//CSC")
        Return If(nodo Is Nothing, "", nodo.InnerText)
    End Function

    Public Function Compatibile(Qual1 As String, Qual2 As String, TC As String) As Boolean
        Return ValiditaCodice2("QUALTC", TC, Qual1 & "|" & Qual2) = 0
    End Function

    Public Function CompatibileTipoLav(TipoLav As String, Dal As String, strCC As String, Qual1 As String, Qual2 As String, TC As String) As Boolean
        Return CompatibileTipoLav1(TipoLav, Dal, strCC, Qual1, Qual2, TC)
    End Function

    Public Function CompatibileTipoLav1(TipoLav As String, Dal As String, strCC As Object, Qual1 As String, Qual2 As String, TC As String) As Boolean
        Return ValiditaCodice("TIPOLAV", TipoLav, AnnoMese(Dal), String.Join("|", CSC(strCC), Qual1, Qual2, TC)) = 0
    End Function

    ' la tabella Q3TC elenca le coppie incompatibili
    Public Function IncompatibileQ3TC(Qual3 As String, TC As String, Qdata As String) As Boolean
        Return ValiditaCodice("Q3TC", TC, AnnoMese(Qdata), Qual3) = 0
    End Function

    Public Function CompatibileMalattia(strCC As String, CodEvento As String) As Boolean
        Return ValiditaCodice2("MALATTIA", CodEvento, CSC(strCC)) = 0
    End Function

    Public Function CompatibileMaternita(strCC As String, CodEvento As String) As Boolean
        Return ValiditaCodice2("MATERNITA", CodEvento, CSC(strCC)) = 0
    End Function

    Public Function CompatibileL88(strCC As String, CodEvento As String) As Boolean
        Return ValiditaCodice2("L88", CodEvento, CSC(strCC)) = 0
    End Function

    Public Function CompatibileCig(strCC As String, Qual1 As String, CodEvento As String) As Boolean
        Return ValiditaCodice2("CIG", CodEvento, CSC(strCC) & "|" & Qual1) = 0
    End Function

    Public Function CompatibileImponibile(strCC As String, Qual1 As String) As Boolean
        Return ValiditaCodice2("IMPONIBILE", Qual1, CSC(strCC)) = 0
    End Function

    ' il codice e' valido nel mese di dal e in quello di al
    Private Function ValidoDalAl(tipoCodice As String, codice As String, Dal As Date, Al As Date, Optional attributo As String = "") As Boolean
        Return ValiditaCodice(tipoCodice, codice, AnnoMese(Dal), attributo) = 0 AndAlso ValiditaCodice(tipoCodice, codice, AnnoMese(Al), attributo) = 0
    End Function

    Public Function EsisteCA(ca As String, Dal As Date, Al As Date) As Boolean
        Return ValidoDalAl("CA", ca, Dal, Al)
    End Function

    Public Function CompatibilitaCACA(ca As String, ca1 As String, Dal As Date, Al As Date) As Boolean
        Return ValidoDalAl("CACA", ca1, Dal, Al, ca)
    End Function

    Public Function CompatibilitaCACSC(ca As String, csc As String, Dal As Date, Al As Date) As Boolean
        Return ValidoDalAl("CACSC", ca, Dal, Al, csc)
    End Function

    ' il CSC e' presente in tabella in un periodo qualsiasi
    Public Function EsisteCSC(csc As String) As Boolean
        Return ValiditaCodice2("CSC", csc) <> 9
    End Function

    ' descrizione del codice ufficio (QB) valido nel giorno, "" se non presente
    Public Function StringaCodUffQB(cod As String, Dal As Date) As String
        Return GestoreControlliNew.DescrizioneCodice("CODUFFQB", cod, Format(Dal, "yyyy-MM-dd"))
    End Function

    Public Function StringaCodUffQD(cod As String, Dal As Date) As String
        Return GestoreControlliNew.DescrizioneCodice("CODUFFQD", cod, Format(Dal, "yyyy-MM-dd"))
    End Function

    Public Function NodoCodUffQB(cod As String, Dal As Date) As XmlNode
        Return NodoCodUff("CodUffQB", StringaCodUffQB(cod, Dal))
    End Function

    Public Function NodoCodUffQD(cod As String, Dal As Date) As XmlNode
        Return NodoCodUff("CodUffQD", StringaCodUffQD(cod, Dal))
    End Function

    ' elemento con la descrizione come testo, Nothing se la descrizione manca
    Private Function NodoCodUff(nome As String, descr As String) As XmlNode
        If descr = "" Then Return Nothing
        Dim nodo As XmlNode = New XmlDocument().CreateElement(nome)
        nodo.InnerText = descr
        Return nodo
    End Function

End Class
