Public Class NotificaMediasDiferentesTests

    <Fact>
    Public Sub MailsOnlyStudentWhoseAveragesDifferAndRunsOnce()
        Dim bd As New Bd()
        Dim notas = {"1, 1", "2, 1", "3, 1", "4, 2", "5, 3", "6, 4", "7, 4", "8, 5", "10, 6"}
        bd.X("insert into I_IdentAluno (PK_IdentAluno, NumeroProcesso) values (1, 1001), (2, 1002);" &
             "insert into D_HabilitacoesSecundario (PK_HabilitacoesSecundario, FK_Aluno, Activo, Despacho, MediaDeAcesso) values (1, 1, 1, 1, 146), (2, 2, 1, 1, 140);" &
             "insert into D_HabilitacoesSecundarioNotas (FK_HabilitacoesSecundario, FK_Disciplina, FK_TipoDisciplina, NotaFinal) values (1, 1006, 0, '20'), " &
             String.Join(", ", {1, 2}.SelectMany(Function(h) notas.Select(Function(n) $"({h}, {n}, '14')"))))
        bd.Correr("NotificaMediasDiferentes", "Run")
        bd.Correr("NotificaMediasDiferentes", "Run")
        Dim mail = Assert.Single(Bd.Mails())
        Assert.Contains("Alunos com diferença nas médias: 1001: 14.6 » 14.3", mail)
        Assert.DoesNotContain("1002", mail)
    End Sub

End Class
