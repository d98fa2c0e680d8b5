Imports System.Drawing.Imaging

Public Class ResizePhotosAlunosTests

    <Fact>
    Public Sub ScalesDownOnceSkippingDamagedPhotos()
        Dim bd As New Bd()
        ' Photo 1 is 900 by 1200; rows 2 to 4 hold null, empty and three zero bytes.
        bd.X("insert into Imagem (PK_Imagem, FK_Aluno, Imagem) values (1, 10, " & Foto(900, 1200, ImageFormat.Jpeg) & "), (2, 11, null), (3, 12, X''), (4, 13, X'000000')")
        bd.Correr("ResizePhotosAlunos", "Run")
        ' The longer side ends at 400, so 900 by 1200 becomes 300x400, still JPEG.
        Assert.Equal("300x400 Jpeg", Tamanho(bd.Valor("select Imagem from Imagem where PK_Imagem = 1")))
        ' The three-zero-byte photo is left as stored instead of failing the run.
        Assert.Equal(1L, bd.Valor("select count(*) from Imagem where Imagem = X'000000'"))

        ' The log lets the task run once; later photos wait for a forced run.
        bd.X("insert into Imagem (PK_Imagem, FK_Aluno, Imagem) values (5, 14, " & Foto(900, 1200, ImageFormat.Jpeg) & ")")
        bd.Correr("ResizePhotosAlunos", "Run")
        Assert.Equal("900x1200 Jpeg", Tamanho(bd.Valor("select Imagem from Imagem where PK_Imagem = 5")))
        ' Passing True, with the task name as second argument, is the call that resizes photo 5.
        bd.Correr("ResizePhotosAlunos", "ResizePhotosAlunos", True)
        Assert.Equal("300x400 Jpeg", Tamanho(bd.Valor("select Imagem from Imagem where PK_Imagem = 5")))
    End Sub

End Class
