Imports Xunit

Public Class AnagraficaTests
    Private ReadOnly fr As New FenviRio

    <Fact>
    Public Sub MatricolaEsattaTornaLaMatricolaValidata()
        ' Surrounding spaces are trimmed before the ten-digit check, and the trimmed form is what
        ' comes back.
        Assert.Equal("1234567890", fr.MatricolaEsatta(" 1234567890 "))
    End Sub

    <Fact>
    Public Sub MatricolaNonDiDieciCifreTornaVuoto()
        Assert.Equal("", fr.MatricolaEsatta("123456789"))
        Assert.Equal("", fr.MatricolaEsatta("123456789A"))
    End Sub

    <Fact>
    Public Sub CodiceFiscaleEsattoTornaLaFormaMaiuscola()
        Assert.Equal("RSSMRA85T10A562S", fr.CodiceFiscaleEsatto(" rssmra85t10a562s "))
    End Sub

    <Fact>
    Public Sub CodiceFiscaleControllaIlCarattereDiControllo()
        Assert.Equal("", fr.CodiceFiscaleEsatto("RSSMRA85T10A562T"))
        ' The check digit of this 11-digit code is 7: the digits 0,0,7,4,3,1,1,0,1,5, with every
        ' second one doubled (10 becomes 1), sum to 23, and (10 - 3) mod 10 = 7.
        Assert.Equal("00743110157", fr.CodiceFiscaleEsatto("00743110157"))
        Assert.Equal("", fr.CodiceFiscaleEsatto("00743110158"))
        Assert.Equal("", fr.CodiceFiscaleEsatto("RSSMRA85T10A56"))
    End Sub

    <Fact>
    Public Sub CodiceFiscaleMatrinpsPassaComE()
        ' This value comes back exactly as given, with the lower-case x kept.
        Assert.Equal("MATRINPS1234567890x", fr.CodiceFiscaleEsatto("MATRINPS1234567890x"))
    End Sub
End Class
