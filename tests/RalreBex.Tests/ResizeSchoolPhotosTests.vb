Imports System.Drawing.Imaging

Public Class ResizeSchoolPhotosTests

    <Fact>
    Public Sub ScalesDownBothLogos()
        Dim bd As New Bd()
        ' School logo is a 500 by 1000 PNG; ministry logo an 800 by 600 JPEG.
        bd.X("insert into LogotiposRelatoriosEnsinoBasico (PK_LogotipoRelatorioEnsinoBasico, LogotipoEscola, LogotipoMinisterio) values (1, " & Foto(500, 1000, ImageFormat.Png) & ", " & Foto(800, 600, ImageFormat.Jpeg) & ")")
        bd.Correr("ResizeSchoolPhotos", "Run")
        ' The longer side ends at 400 in both: 1000 gives a width of 200, and 800 gives a height
        ' of 300. Each keeps its format.
        Assert.Equal("200x400 Png", Tamanho(bd.Valor("select LogotipoEscola from LogotiposRelatoriosEnsinoBasico")))
        Assert.Equal("400x300 Jpeg", Tamanho(bd.Valor("select LogotipoMinisterio from LogotiposRelatoriosEnsinoBasico")))
        Assert.Equal(2L, bd.Valor("select count(*) from D_Log"))
    End Sub

End Class
