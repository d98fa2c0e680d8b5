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
        bd.X("insert into C_Curso (PK_Curso, NomeExtenso, Codigo_Interno, CursoOficial) values (1, 'Ciências e Tecnologias', 635, 1); insert into C_Disciplina (PK_Disciplina, Nome) values (300, 'Matemática'), (202, 'Biologia');" &
             "insert into C_MatrizCurricular (PK_MatrizCurricular, FK_Curso, FK_Disciplina) values (10, 1, 300), (11, 1, 202); insert into C_CorrespondenciaTipoDisciplinasSecundario (Fk_MatrizCurricular, Fk_TipoDisciplina) values (10, 3), (11, 3)")
        bd.Correr("NotificaDL55", "Run")
        Dim mail = Assert.Single(Bd.Mails())
        Assert.Contains("Subject: DL55 info", mail)
        Assert.Contains("PK_MatrizCurricular: 10 | NomeExtenso: Ciências e Tecnologias | Codigo_Interno: 635 | Curso: Matemática", mail)
        Assert.DoesNotContain("Biologia", mail)
    End Sub

End Class

Public Class CopiaNotasClassificacaoInternaParaTerceiroPeriodoSecundarioTests

    <Fact>
    Public Sub WrongPasswordReturnsFalseAndChangesNothing()
        Dim bd As New Bd()
        bd.X("insert into M_Turma (PK_Turma, AnoLectivo, FK_Ano) values (1, 2020, 14); insert into M_Matricula (PK_Matricula, FK_Turma) values (1, 1); insert into M_LinhaMatricula (PK_LinhaMatricula, FK_Matricula, FK_OfertaTurno) values (1, 1, 1);" &
             "insert into M_LinhaMatriculaNotas (PK_LinhaMatriculaNota, FK_LinhaMatricula, Nota3P) values (1, 1, '12'); insert into M_LinhaMatriculaNotasSecundario (Fk_LinhaMatriculaNotas, NotaCF) values (1, '15')")
        Assert.False(bd.Correr("CopiaNotasClassificacaoInternaParaTerceiroPeriodoSecundario", "Run", 2020, "errada"))
        Assert.Equal("12", bd.Valor("select Nota3P from M_LinhaMatriculaNotas"))
    End Sub

End Class

Public Class MigraParametrosTests

    <Fact>
    Public Sub RebuildsLinkTablesOnceLeavingYear4Out()
        Dim bd As New Bd()
        bd.X("insert into C_ParametroSecundario (PK_ParametroSecundario) values (1); insert into D_NomeAnoEscolar (PK_NomeAnoEscolar, FK_NivelEnsino) values (1, 1), (4, 1), (5, 2);" &
             "insert into C_Curso (PK_Curso, FK_NivelEnsino) values (10, 1), (20, 2); insert into C_MatrizCurricular (PK_MatrizCurricular, FK_Curso) values (100, 10);" &
             "insert into C_ParametroCurriculoDisciplina (PK_ParametroCurriculoDisciplina, FK_MatrizCurricular) values (1000, 100); insert into C_ParametroAvaliacao (PK_ParametroAvaliacao, FK_Curso) values (8, 20);" &
             "insert into C_ParametroSecundarioAnoEscolar (FK_Parametro, FK_AnoEscolar, Disponivel) values (99, 99, 0)")
        ' A course of a level with no year but 4 stops the run before the tables are emptied.
        bd.X("insert into C_Curso (PK_Curso, FK_NivelEnsino) values (30, 3); insert into C_ParametroAvaliacao (PK_ParametroAvaliacao, FK_Curso) values (9, 30)")
        Assert.ThrowsAny(Of Exception)(Sub() bd.Correr("MigraParametros", "Run"))
        Assert.Equal("99-99", bd.Valor("select group_concat(FK_Parametro || '-' || FK_AnoEscolar) from C_ParametroSecundarioAnoEscolar"))

        bd.X("delete from C_ParametroAvaliacao where PK_ParametroAvaliacao = 9")
        bd.Correr("MigraParametros", "Run")
        Assert.Equal("1-14 1-15 1-16", String.Join(" ", bd.Q("select FK_Parametro || '-' || FK_AnoEscolar from C_ParametroSecundarioAnoEscolar order by 1").Rows.Cast(Of DataRow).Select(Function(r) r(0))))
        Assert.Equal("1000-1", bd.Valor("select group_concat(FK_Parametro || '-' || FK_AnoEscolar) from C_ParametroCurriculoDisciplinaAnoEscolar"))
        Assert.Equal("8-5", bd.Valor("select group_concat(FK_Parametro || '-' || FK_AnoEscolar) from C_ParametroAvaliacaoAnoEscolar"))

        bd.X("delete from C_ParametroAvaliacaoAnoEscolar")
        bd.Correr("MigraParametros", "Run")
        Assert.Equal(0L, bd.Valor("select count(*) from C_ParametroAvaliacaoAnoEscolar"))
    End Sub

End Class

Public Class NotificaGMAILSMTPTests

    <Fact>
    Public Sub PastCutoffDoesNothing()
        Dim bd As New Bd()
        bd.X("insert into D_Configuracao (Smtp) values ('smtp.escola.example')")
        bd.Correr("NotificaGMAILSMTP", "Run")
        Assert.Empty(Bd.Mails())
        Assert.Equal(0L, bd.Valor("select count(*) from D_Log"))
    End Sub

End Class

Public Class NotificaMatriculasErradasGestaoTurmaSecundarioTests

    <Fact>
    Public Sub MailsEmptyGradesOfEachYearOnce()
        Dim bd As New Bd()
        bd.X("insert into M_Turma (PK_Turma, AnoLectivo, FK_Ano) values (2, 2020, 15), (3, 2020, 16), (4, 2019, 15); insert into M_Matricula (PK_Matricula, FK_Turma, FK_Aluno) values (10, 2, 1), (20, 3, 2), (30, 4, 3);" &
             "insert into M_OfertaCurricular (PK_OfertaCurricular, FK_Turma, FK_MatrizCurricular) values (10, 2, 300), (20, 3, 400), (30, 4, 300); insert into M_OfertaTurno (PK_OfertaTurno, FK_OfertaCurricular, Numero) values (10, 10, 1), (20, 20, 1), (30, 30, 1);" &
             "insert into M_LinhaMatricula (PK_LinhaMatricula, FK_Matricula, FK_OfertaTurno) values (10, 10, 10), (20, 20, 20), (30, 30, 30); insert into C_MatrizCurricular (PK_MatrizCurricular, FK_Curso, FK_Disciplina, FK_GrupoOpcaoDisciplinar) values (300, 10, 50, 0), (400, 10, 60, 0);" &
             "insert into C_CorrespondenciaTipoDisciplinasSecundario (Fk_MatrizCurricular, Fk_TipoDisciplina) values (300, 1), (400, 3); insert into D_HabilitacoesSecundario (PK_HabilitacoesSecundario, FK_Aluno, Activo) values (1, 1, 1), (2, 2, 1), (3, 3, 1);" &
             "insert into D_HabilitacoesSecundarioNotas (FK_HabilitacoesSecundario, FK_Disciplina, FK_GrupoOpcaoDisciplinar, FK_TipoDisciplina, Nota10Ano) values (1, 50, 0, 1, ''), (2, 60, 0, 3, '14'), (3, 50, 0, 1, null);" &
             "insert into I_IdentAluno (PK_IdentAluno, NumeroProcesso) values (1, 1001), (2, 2002), (3, 3003)")
        bd.Correr("NotificaMatriculasErradasGestaoTurmaSecundario", "Run")
        bd.Correr("NotificaMatriculasErradasGestaoTurmaSecundario", "Run")
        Dim mail = Assert.Single(Bd.Mails())
        Assert.Contains("Subject: Validação de matriculas erradas gestão de turmas", mail)
        Assert.EndsWith("Alunos com situação inválida nas matriculas de 2020/21: 1001, 2002", mail)
    End Sub

End Class
