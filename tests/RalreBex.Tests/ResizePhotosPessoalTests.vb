Imports System.Drawing.Imaging

Public Class ResizePhotosPessoalTests

    <Fact>
    Public Sub ScalesDownOnlyTheLargePhoto()
        Dim bd As New Bd()
        ' The PNG literal is kept so the stored bytes can be compared after the run.
        Dim pequena = Foto(200, 150, ImageFormat.Png)
        bd.X("insert into Imagens_Pessoal (PK_ImagensPessoal, Imagem) values (1, " & Foto(1200, 900, ImageFormat.Jpeg) & "), (2, " & pequena & ")")
        bd.Correr("ResizePhotosPessoal", "Run")
        ' 1200 by 900 becomes 400x300, the longer side ending at 400.
        Assert.Equal("400x300 Jpeg", Tamanho(bd.Valor("select Imagem from Imagens_Pessoal where PK_ImagensPessoal = 1")))
        ' The comparison gives 1 when photo 2's bytes are unchanged, so the 200 by 150 photo is
        ' not rewritten.
        Assert.Equal(1L, bd.Valor("select Imagem = " & pequena & " from Imagens_Pessoal where PK_ImagensPessoal = 2"))
        Assert.Equal(1L, bd.Valor("select count(*) from D_Log where Tipo = '2BC5A234-1222-4BBE-B16A-70F258700EE8'"))
    End Sub

End Class
