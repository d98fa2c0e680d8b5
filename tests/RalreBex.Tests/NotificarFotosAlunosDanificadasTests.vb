Imports System.Drawing.Imaging

Public Class NotificarFotosAlunosDanificadasTests

    <Fact>
    Public Sub MailsStudentsWithNullEmptyOrZeroPhoto()
        Dim bd As New Bd()
        ' Four students with photos that are null, empty, three zero bytes, and a real 30 by 40
        ' JPEG; only the first three count as damaged.
        bd.X("insert into I_IdentAluno (PK_IdentAluno, NumeroProcesso, Nome) values (1, 101, 'Ana'), (2, 102, 'Rui'), (3, 103, 'Eva'), (4, 104, 'Luis');" &
             "insert into Imagem (PK_Imagem, FK_Aluno, Imagem) values (1, 1, null), (2, 2, X''), (3, 3, X'000000'), (4, 4, " & Foto(30, 40, ImageFormat.Jpeg) & ")")
        bd.Correr("NotificarFotosAlunosDanificadas", "Run")
        Dim mail = Assert.Single(Bd.Mails())
        ' Damaged students are listed as process number and name, joined by <br /> in row order.
        Assert.Contains("101 Ana<br />102 Rui<br />103 Eva", mail)
        Assert.DoesNotContain("Luis", mail)
        ' The run leaves exactly one log row of the task's type.
        Assert.Equal(1L, bd.Valor("select count(*) from D_Log where Tipo = '2874A4B0-62A1-4A91-8CA5-537DC3F801B1'"))
    End Sub

End Class
