''' <summary>
''' Checks the rebuilding of the parameter to school-year link tables: a failing run leaves them
''' untouched, a good run rebuilds them, and a later run rebuilds nothing.
''' </summary>
Public Class MigraParametrosTests

    <Fact>
    Public Sub RebuildsLinkTablesOnceLeavingYear4Out()
        Dim bd As New Bd()
        ' Years 1 and 4 belong to level 1 and year 5 to level 2. Parameter 1000 reaches course 10
        ' (level 1) through matrix 100, and parameter 8 uses course 20 (level 2). Row 99-99 marks
        ' the old content.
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
        ' The secondary parameter gets years 14, 15 and 16, and none of them has a
        ' D_NomeAnoEscolar row.
        Assert.Equal("1-14 1-15 1-16", String.Join(" ", bd.Q("select FK_Parametro || '-' || FK_AnoEscolar from C_ParametroSecundarioAnoEscolar order by 1").Rows.Cast(Of DataRow).Select(Function(r) r(0))))
        ' Level 1 has years 1 and 4, but only year 1 is linked.
        Assert.Equal("1000-1", bd.Valor("select group_concat(FK_Parametro || '-' || FK_AnoEscolar) from C_ParametroCurriculoDisciplinaAnoEscolar"))
        ' Year 5 is the only year of course 20's level 2.
        Assert.Equal("8-5", bd.Valor("select group_concat(FK_Parametro || '-' || FK_AnoEscolar) from C_ParametroAvaliacaoAnoEscolar"))

        bd.X("delete from C_ParametroAvaliacaoAnoEscolar")
        bd.Correr("MigraParametros", "Run")
        ' The emptied table stays empty, so a completed migration does not run again.
        Assert.Equal(0L, bd.Valor("select count(*) from C_ParametroAvaliacaoAnoEscolar"))
    End Sub

End Class
