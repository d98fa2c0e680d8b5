Public Class NotificaMediasDiferentesTests

    <Fact>
    Public Sub MailsOnlyStudentWhoseAveragesDifferAndRunsOnce()
        Dim bd As New Bd()
        ' Each entry is "FK_Disciplina, FK_TipoDisciplina", and every record gets them with
        ' NotaFinal '14'. Record 3 skips "1, 1", which it holds with '19' instead.
        Dim notas = {"1, 1", "2, 1", "3, 1", "4, 2", "5, 3", "6, 4", "7, 4", "8, 5", "10, 6"}
        ' Student 3 averages 131/9 = 14.6; his bonus lifts the new average to 15.0, above it.
        bd.X("insert into I_IdentAluno (PK_IdentAluno, NumeroProcesso) values (1, 1001), (2, 1002), (3, 1003);" &
             "insert into D_HabilitacoesSecundario (PK_HabilitacoesSecundario, FK_Aluno, Activo, Despacho, MediaDeAcesso) values (1, 1, 1, 1, 146), (2, 2, 1, 1, 140), (3, 3, 1, 1, 146);" &
             "insert into D_HabilitacoesSecundarioNotas (FK_HabilitacoesSecundario, FK_Disciplina, FK_TipoDisciplina, NotaFinal) values (1, 1006, 0, '20'), (3, 1006, 0, '20'), (3, 1, 1, '19'), " &
             String.Join(", ", {1, 2, 3}.SelectMany(Function(h) notas.Skip(If(h = 3, 1, 0)).Select(Function(n) $"({h}, {n}, '14')"))))
        bd.Correr("NotificaMediasDiferentes", "Run")
        bd.Correr("NotificaMediasDiferentes", "Run")
        Dim mail = Assert.Single(Bd.Mails())
        ' A stored MediaDeAcesso of 146 shows as 14.6, and the recomputed average follows the "»".
        Assert.Contains("Alunos com diferença nas médias: 1001: 14.6 » 14.3; 1003: 15.1 » 15", mail)
        ' Student 1002's stored 140 matches its nine grades of 14, so it is not listed.
        Assert.DoesNotContain("1002", mail)
    End Sub

End Class
