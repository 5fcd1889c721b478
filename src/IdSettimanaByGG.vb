''' <summary>
''' Caches IdSettimanaByGG results under the key "giorno|annomese". Each IdSettimanaByGG computes
''' Result once in its constructor through GestoreSettimane.GetIdSettimanabyGG, so a cache hit skips
''' that work. AddItemAndReturnIt keeps whichever entry was stored first under a key and returns it,
''' so a duplicate never throws. This class has no locking of its own; GestoreControlliNew calls it
''' inside SyncLock.
''' </summary>
Public Class DBIdSettimanaByGG
    Private Cache As Dictionary(Of String, IdSettimanaByGG)
    Public Sub New()
        Me.Cache = New Dictionary(Of String, IdSettimanaByGG)
    End Sub
    Public Function HasItem(pGiorno As Integer, pAnnoMese As String) As Boolean
        Dim strKey As String = String.Format("{0}|{1}", pGiorno, pAnnoMese)
        Return Me.Cache.ContainsKey(strKey)
    End Function
    Public Function Item(pGiorno As Integer, pAnnoMese As String) As IdSettimanaByGG
        Dim strKey As String = String.Format("{0}|{1}", pGiorno, pAnnoMese)
        Return Me.Cache.Item(strKey)
    End Function
    Public Function AddItemAndReturnIt(pItem As IdSettimanaByGG) As IdSettimanaByGG
        Dim strKey As String = String.Format("{0}|{1}", pItem.Giorno, pItem.AnnoMese)
        If Not Me.Cache.ContainsKey(strKey) Then
            Me.Cache.Add(strKey, pItem)
        End If
        Return Me.Cache.Item(strKey)
    End Function
    Public Sub Clear()
        Me.Cache.Clear()
    End Sub
End Class

Public Class IdSettimanaByGG
    Public Giorno As Integer
    Public AnnoMese As String
    Public Result As Integer

    Public Sub New(pGiorno As Integer, pAnnoMese As String)
        Me.Giorno = pGiorno
        Me.AnnoMese = pAnnoMese
        Dim GS As GestoreSettimane = New GestoreSettimane
        Me.Result = GS.GetIdSettimanabyGG(pGiorno, pAnnoMese)
        GS = Nothing
    End Sub
End Class
