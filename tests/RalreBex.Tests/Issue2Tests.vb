Public Class ApagarDatasSituacaoSeMatriculadoTests

    <Fact>
    Public Sub ClearsDateOfEnrolledOnlyAndLogs()
        Dim bd As New Bd()
        bd.X("insert into M_Matricula (PK_Matricula, FK_SituacaoDaMatricula, DataSituacaoDaMatricula) values (1, 1, '2024-01-02 00:00:00'), (2, 2, '2024-01-02 00:00:00')")
        bd.Correr("ApagarDatasSituacaoSeMatriculado", "Run")
        Assert.True(IsDBNull(bd.Valor("select DataSituacaoDaMatricula from M_Matricula where PK_Matricula = 1")))
        Assert.Equal("52372DE3-C1D7-49FC-AC0F-ACA84E6B8677", bd.Valor("select ModifiedBy from M_Matricula where PK_Matricula = 1"))
        Assert.False(IsDBNull(bd.Valor("select DataSituacaoDaMatricula from M_Matricula where PK_Matricula = 2")))
        Assert.Equal(1L, bd.Valor("select count(*) from D_Log where Tipo = '52372DE3-C1D7-49FC-AC0F-ACA84E6B8677'"))
    End Sub

End Class

Public Class NotificaDL55Tests

    <Fact>
    Public Sub MailsOnlyWrongMatrices()
        Dim bd As New Bd()
        bd.X("insert into C_Curso values (1, 'Ciências e Tecnologias', 635, 1, 3); insert into C_Disciplina values (300, 'Matemática'), (202, 'Biologia');" &
             "insert into C_MatrizCurricular values (10, 1, 300, 0), (11, 1, 202, 0); insert into C_CorrespondenciaTipoDisciplinasSecundario values (1, 10, 3), (2, 11, 3)")
        bd.Correr("NotificaDL55", "Run")
        Dim mail = Assert.Single(Bd.Mails())
        Assert.Contains("Subject: DL55 info", mail)
        Assert.Contains("PK_MatrizCurricular: 10 | NomeExtenso: Ciências e Tecnologias | Codigo_Interno: 635 | Curso: Matemática", mail)
        Assert.DoesNotContain("Biologia", mail)
    End Sub

End Class
