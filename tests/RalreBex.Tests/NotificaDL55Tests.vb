''' <summary>
''' Checks that the DL55 mail lists matrix 10 but not matrix 11, though both have type 3, and that
''' its line gives the discipline name under the label Curso.
''' </summary>
Public Class NotificaDL55Tests

    <Fact>
    Public Sub MailsOnlyWrongMatrices()
        Dim bd As New Bd()
        bd.X("insert into C_Curso (PK_Curso, NomeExtenso, Codigo_Interno, CursoOficial) values (1, 'Ciências e Tecnologias', 635, 1); insert into C_Disciplina (PK_Disciplina, Nome) values (300, 'Matemática'), (202, 'Biologia');" &
             "insert into C_MatrizCurricular (PK_MatrizCurricular, FK_Curso, FK_Disciplina) values (10, 1, 300), (11, 1, 202); insert into C_CorrespondenciaTipoDisciplinasSecundario (Fk_MatrizCurricular, Fk_TipoDisciplina) values (10, 3), (11, 3)")
        bd.Correr("NotificaDL55", "Run")
        Dim mail = Assert.Single(Bd.Mails())
        Assert.Contains("Subject: DL55 info", mail)
        Assert.Contains("PK_MatrizCurricular: 10 | NomeExtenso: Ciências e Tecnologias | Codigo_Interno: 635 | Curso: Matemática", mail)
        Assert.DoesNotContain("Biologia", mail)
    End Sub

End Class
