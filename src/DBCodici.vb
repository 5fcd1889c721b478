''' <summary>
''' Holds code tables read from XML and answers whether a code is valid in a month and what it
''' describes on a day. Codice turns each element child of a table node into an Elemento. DBCodici
''' files each Codice under its name, a bar and its ASCENDENTE value, and both lookups rebuild that
''' key. Periods are compared as strings, so Dal, Al and the checked date must all be in yyyy-MM-dd
''' form.
''' </summary>
Public Class Elemento
    Public Dal As String
    Public Al As String
    Public Cod As String
    Public Descr As String
    Public Sub New(pDal As String, pAl As String, pCod As String, pDescr As String)
        Me.Dal = pDal
        Me.Al = pAl
        Me.Cod = pCod
        Me.Descr = pDescr
    End Sub
End Class

Public Class Codice
    Public Name As String
    Public Ascendente As String
    Public Elementi As List(Of Elemento)
    Public Sub New(node As System.Xml.XmlNode)
        Me.Elementi = New List(Of Elemento)
        Me.Name = node.Name
        ' Without the attribute, Ascendente stays Nothing, which String.Format writes as empty, so
        ' the key becomes "Name|".
        If Not node.Attributes Is Nothing AndAlso Not node.Attributes("ASCENDENTE") Is Nothing Then
            Me.Ascendente = node.Attributes("ASCENDENTE").InnerText
        End If
        Dim e As System.Xml.XmlNode
        Dim sAl As String, sCod As String, sDal As String, sDescr As String
        For Each e In node.ChildNodes
            If e.NodeType = System.Xml.XmlNodeType.Element Then
                ' Each element child needs Dal, Al, Cod and Descr children; a missing one yields
                ' Nothing, and InnerText then throws, ending the load.
                sDal = e("Dal").InnerText
                sAl = e("Al").InnerText
                sCod = e("Cod").InnerText
                sDescr = e("Descr").InnerText
                AddElemento(sDal, sAl, sCod, sDescr)
            End If
        Next
    End Sub
    Private Sub AddElemento(pDal As String, pAl As String, pCod As String, pDescr As String)
        Me.Elementi.Add(New Elemento(pDal, pAl, pCod, pDescr))
    End Sub
End Class

Public Class DBCodici
    Private Codici As Dictionary(Of String, Codice)
    Public Sub New()
        Me.Codici = New Dictionary(Of String, Codice)
    End Sub
    Public Function AddCodice(pCod As Codice) As Codice
        Dim strKey As String = String.Format("{0}|{1}", pCod.Name, pCod.Ascendente)
        ' A second table with the same name and ASCENDENTE makes Add throw.
        Me.Codici.Add(strKey, pCod)
        Return Me.Codici(strKey)
    End Function
    Public Sub Clear()
        Me.Codici.Clear()
    End Sub

    Public Function ValiditaCodiceNew(ByVal TipoCodice As String, ByVal codice As String, ByVal AnnoMese As String, Optional ByVal attributo As String = "") As Integer
        ' 9 means the table or the code was not found, 1 that the code exists but no period covers
        ' the date, and 0 that one does.
        Dim result As Integer = 9
        Dim DataControllo As String = ""

        Try
            If Not AnnoMese = "" Then
                Dim t As DateTime
                Dim giorno As String, mese As String, anno As String
                Dim s As String

                ' AnnoMese is yyyyMM: "202402" gives February 1, then March 1, then February 29,
                ' so the check date is "2024-02-29", the month's last day.
                s = Mid(AnnoMese, 1, 4) & "/" & Mid(AnnoMese, 5, 2) & "/ 01"
                t = CDate(s)
                t = t.AddMonths(1)
                t = t.AddDays(-1)

                anno = Format(Year(t), "0000")
                mese = Format(Month(t), "00")
                giorno = Format(t.Day, "00")

                DataControllo = anno & "-" & mese & "-" & giorno
            End If

            If DataControllo.Trim = "" Then
                ' Without AnnoMese, the check date is January 31 of the current year.
                DataControllo = Year(Now) & "-01-31"
            End If

            Dim elem As Codice = Nothing
            Try
                ' A missing key throws; the exception is swallowed, so elem stays Nothing and 9 is
                ' returned.
                elem = Codici(String.Format("{0}|{1}", TipoCodice, attributo))
            Catch

            End Try
            If Not elem Is Nothing Then
                Dim lst As List(Of Elemento) = elem.Elementi.FindAll(Function(e) (e.Cod = codice))
                If Not lst Is Nothing AndAlso lst.Count > 0 Then
                    ' Bounds are inclusive, and any one covering entry is enough: "2024-02-29"
                    ' against "2024-01-01".."2024-12-31" gives 0.
                    Dim trovato As Boolean = lst.Exists(Function(e) (DataControllo >= e.Dal And DataControllo <= e.Al))
                    result = IIf(trovato, 0, 1)
                End If
            End If
        Catch ex As Exception
            ' Other failures, such as an AnnoMese that CDate cannot parse, reach the caller with
            ' the original number and description.
            Err.Raise(Err.Number, Err.Source, Err.Description, Err.HelpFile, Err.HelpContext)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Returns the Descr of the entry with that code, in a table without ASCENDENTE, whose period
    ''' covers the day (yyyy-MM-dd), or an empty string if the table, the code or such a period is
    ''' not found.
    ''' </summary>
    Public Function DescrizioneCodice(ByVal TipoCodice As String, ByVal codice As String, ByVal Data As String) As String
        Dim elem As Codice = Nothing
        If Not Codici.TryGetValue(TipoCodice & "|", elem) Then Return ""
        ' When periods overlap, the first matching entry in XML order wins.
        Dim trovato As Elemento = elem.Elementi.Find(Function(e) (e.Cod = codice And Data >= e.Dal And Data <= e.Al))
        Return If(trovato Is Nothing, "", trovato.Descr)
    End Function
End Class
