Imports Xunit

Public Class MesiTests
    Private ReadOnly fr As New FenviRio

    <Fact>
    Public Sub AiutiPerMesiEDate()
        ' 2016 is a leap year, so February has 29 days.
        Assert.Equal(29, fr.GiorniMese("2016-02"))
        Assert.Equal("201403", fr.AnnoMese("2014-03"))
        Assert.Equal("2014-04", fr.AnnoMesePrecedente("2014-05"))
        Assert.Equal("2014-10", fr.AnnoMeseSuccessivo("2014-09"))
        Assert.Equal(2014, fr.AnnoDenuncia("2014-03"))
        Assert.Equal(3, fr.MeseDenuncia("2014-03"))
        ' A full date gives yyyyMMdd as a number. A month alone gives only the two-digit year and
        ' the month: "2014-03" gives 1403.
        Assert.Equal(20140315, fr.AnnoMeseGiorno("2014-03-15"))
        Assert.Equal(1403, fr.AnnoMeseGiorno("2014-03"))
        ' The timestamp is the local time to the second, with no fraction or zone.
        Assert.Matches("^" & Now.ToString("yyyy-MM-dd") & "T\d{2}:\d{2}:\d{2}$", fr.DataOra())
    End Sub

    <Fact>
    Public Sub CambioAnno()
        Assert.Equal("2013-12", fr.AnnoMesePrecedente("2014-01"))
        Assert.Equal("2015-01", fr.AnnoMeseSuccessivo("2014-12"))
    End Sub

    <Fact>
    Public Sub LunghezzaErrataTornaVuotoOZero()
        ' The same months without the dash have the wrong length and give 0 or "" instead of
        ' throwing.
        Assert.Equal(0, fr.GiorniMese("201402"))
        Assert.Equal("", fr.AnnoMesePrecedente("201401"))
        Assert.Equal("", fr.AnnoMeseSuccessivo("201412"))
        Assert.Equal(0, fr.AnnoDenuncia("201403"))
        Assert.Equal(0, fr.MeseDenuncia("201403"))
        Assert.Equal(0, fr.AnnoMeseGiorno("20140315"))
    End Sub
End Class
