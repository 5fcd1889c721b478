''' <summary>
''' Caches SettimanaMese results under the key "idsettimana|annomese". Each SettimanaMese fills its
''' Boolean Result once in its constructor through GestoreSettimane.SettimanaMese, so a cache hit
''' avoids recomputing it. AddItemAndReturnIt stores an item only when its key is absent and returns
''' the stored one, so a duplicate never throws. This class does no locking itself;
''' GestoreControlliNew makes every call inside its SyncLock.
''' </summary>
Public Class DBSettimanaMese
    Private Cache As Dictionary(Of String, SettimanaMese)
    Public Sub New()
        Me.Cache = New Dictionary(Of String, SettimanaMese)
    End Sub
    Public Function HasItem(pIdSettimana As Integer, pAnnoMese As String) As Boolean
        Dim strKey As String = String.Format("{0}|{1}", pIdSettimana, pAnnoMese)
        Return Me.Cache.ContainsKey(strKey)
    End Function
    Public Function Item(pIdSettimana As Integer, pAnnoMese As String) As SettimanaMese
        Dim strKey As String = String.Format("{0}|{1}", pIdSettimana, pAnnoMese)
        Return Me.Cache.Item(strKey)
    End Function
    Public Function AddItemAndReturnIt(pItem As SettimanaMese) As SettimanaMese
        Dim strKey As String = String.Format("{0}|{1}", pItem.IdSettimana, pItem.AnnoMese)
        If Not Me.Cache.ContainsKey(strKey) Then
            Me.Cache.Add(strKey, pItem)
        End If
        Return Me.Cache.Item(strKey)
    End Function
    Public Sub Clear()
        Me.Cache.Clear()
    End Sub
End Class

Public Class SettimanaMese
    Public IdSettimana As Integer
    Public AnnoMese As String
    Public Result As Boolean

    Public Sub New(ByVal pIdSettimana As Integer, pAnnoMese As String)
        Me.IdSettimana = pIdSettimana
        Me.AnnoMese = pAnnoMese
        Dim GS As GestoreSettimane = New GestoreSettimane
        Me.Result = GS.SettimanaMese(pIdSettimana, pAnnoMese)
        GS = Nothing
    End Sub
End Class
