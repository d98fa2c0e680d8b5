''' <summary>
''' The transfer notification task is checked to store a system notification only for files under
''' the folder named for the school's own code, worded singular or plural by file count. A folder
''' for another code (999999) yields no row. One file in 345678 stores the singular title and
''' "Existe 1 aluno". After two more files are added, the next run stores the plural wording for 3,
''' so the count takes in every file in the folder, not only the new ones. Deleting the folder first
''' keeps files from earlier runs out of the counts.
''' </summary>
Public Class NotificacoesTransferenciaAlunosTests

    <Fact>
    Public Sub StoresNotificationWordedByFileCount()
        Dim bd As New Bd()
        bd.X("insert into D_Escola (PK_Escola, CodigoEscola) values (1, '345678')")
        Dim pasta = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "transferencias")
        If IO.Directory.Exists(pasta) Then IO.Directory.Delete(pasta, True)
        IO.Directory.CreateDirectory(IO.Path.Combine(pasta, "999999"))
        IO.File.WriteAllText(IO.Path.Combine(pasta, "999999", "outra.xml"), "")
        bd.Correr("NotificacoesTransferenciaAlunos", "Run")
        Assert.Equal(0L, bd.Valor("select count(*) from D_NotificacaoSistema"))

        IO.Directory.CreateDirectory(IO.Path.Combine(pasta, "345678"))
        IO.File.WriteAllText(IO.Path.Combine(pasta, "345678", "a.xml"), "")
        bd.Correr("NotificacoesTransferenciaAlunos", "Run")
        IO.File.WriteAllText(IO.Path.Combine(pasta, "345678", "b.xml"), "")
        IO.File.WriteAllText(IO.Path.Combine(pasta, "345678", "c.xml"), "")
        bd.Correr("NotificacoesTransferenciaAlunos", "Run")
        Dim dt = bd.Q("select Titulo, Mensagem, Remetente from D_NotificacaoSistema order by PK_NotificacaoSistema")
        Assert.Equal("Nova transferência de aluno", dt.Rows(0)("Titulo"))
        Assert.StartsWith("Existe 1 aluno disponível", dt.Rows(0)("Mensagem"))
        Assert.Equal("Novas transferências de alunos", dt.Rows(1)("Titulo"))
        Assert.StartsWith("Existem 3 alunos disponíveis", dt.Rows(1)("Mensagem"))
        Assert.Equal("Notificação Transferências", dt.Rows(1)("Remetente"))
    End Sub

End Class
