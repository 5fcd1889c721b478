' Stand-in for the outside INPSTOOLS library: Utility with only the members FENVIRIO calls.

Public Class Utility
    ''' <summary>
    ''' True when the string is not empty and holds digits only.
    ''' </summary>
    Public Function MyIsNumeric(s As String) As Boolean
        If String.IsNullOrEmpty(s) Then Return False
        For Each c As Char In s
            If c < "0"c Or c > "9"c Then Return False
        Next
        Return True
    End Function
End Class
