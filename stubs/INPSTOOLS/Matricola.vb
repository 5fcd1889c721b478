' Stand-in for the outside INPSTOOLS library: Matricola with only the members FENVIRIO calls.

''' <summary>
''' A company registration number is exact when, trimmed, it is 10 digits.
''' </summary>
Public Class Matricola
    Private m_MatricolaValidata As String = ""

    Public ReadOnly Property MatricolaValidata As String
        Get
            Return m_MatricolaValidata
        End Get
    End Property

    Public Function MatricolaEsatta(sMatr As String) As Boolean
        Dim sMatrTrim As String = Trim(sMatr)
        m_MatricolaValidata = ""
        ' la matricola deve essere di 10 cifre
        If Len(sMatrTrim) <> 10 OrElse Not New Utility().MyIsNumeric(sMatrTrim) Then Return False
        m_MatricolaValidata = sMatrTrim
        Return True
    End Function
End Class
