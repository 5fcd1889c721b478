' Stand-in for the outside INPSTOOLS library: CodiceFiscale with only the members FENVIRIO calls.

''' <summary>
''' A fiscal code is exact when, trimmed and upper-cased, it is a person's 16-character code
''' whose last character is the check character of the first 15, or an 11-digit number whose
''' last digit is the check digit of the first 10.
''' </summary>
Public Class CodiceFiscale
    ' valori dei caratteri in posizione dispari (1a, 3a, ...) per cifre 0-9 e lettere A-Z
    Private Shared ReadOnly ValoriDispari() As Integer = {1, 0, 5, 7, 9, 13, 15, 17, 19, 21, 2, 4, 18, 20, 11, 3, 6, 8, 12, 14, 16, 10, 22, 25, 24, 23}

    Private m_CodiceFiscale As String = ""

    Public Property CodiceFiscale As String
        Get
            Return m_CodiceFiscale
        End Get
        Set(value As String)
            m_CodiceFiscale = UCase(Trim(value))
        End Set
    End Property

    Public ReadOnly Property CodiceFiscaleValidato As String
        Get
            Return m_CodiceFiscale
        End Get
    End Property

    Public ReadOnly Property Esatto As Boolean
        Get
            Dim ut As New Utility
            If Len(m_CodiceFiscale) = 11 AndAlso ut.MyIsNumeric(m_CodiceFiscale) Then
                Return Right(m_CodiceFiscale, 1) = CarattereControlloNumerico(m_CodiceFiscale)
            End If
            If Len(m_CodiceFiscale) = 16 AndAlso Not m_CodiceFiscale Like "*[!A-Z0-9]*" Then
                Return Right(m_CodiceFiscale, 1) = CarattereControllo(m_CodiceFiscale)
            End If
            Return False
        End Get
    End Property

    ' carattere di controllo dei primi 15 caratteri del codice di una persona
    Private Shared Function CarattereControllo(cf As String) As String
        Dim somma As Integer = 0
        For i As Integer = 0 To 14
            Dim c As Char = cf(i)
            ' cifre e lettere valgono la loro posizione: 0-9 per le cifre, 0-25 per le lettere
            Dim valore As Integer = If(Char.IsDigit(c), AscW(c) - AscW("0"c), AscW(c) - AscW("A"c))
            ' la prima posizione e' dispari
            somma += If(i Mod 2 = 0, ValoriDispari(valore), valore)
        Next
        Return ChrW(AscW("A"c) + somma Mod 26)
    End Function

    ' cifra di controllo delle prime 10 cifre di un codice numerico
    Private Shared Function CarattereControlloNumerico(cf As String) As String
        Dim somma As Integer = 0
        For i As Integer = 0 To 9
            Dim cifra As Integer = AscW(cf(i)) - AscW("0"c)
            If i Mod 2 = 1 Then
                cifra *= 2
                If cifra > 9 Then cifra -= 9
            End If
            somma += cifra
        Next
        Return CStr((10 - somma Mod 10) Mod 10)
    End Function
End Class
