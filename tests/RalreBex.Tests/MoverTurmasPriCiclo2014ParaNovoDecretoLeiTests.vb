''' <summary>
''' Checks that for 2014 the first-cycle classes move onto one clone of their course with cloned
''' matrices, that 2013 data keep the original, and that nothing changes when the school's FK_Dre is
''' 6.
''' </summary>
Public Class MoverTurmasPriCiclo2014ParaNovoDecretoLeiTests

    ''' <summary>
    ''' dre sets the school's FK_Dre and is the only input that differs between the tests.
    ''' </summary>
    Private Shared Function Preparada(dre As Integer) As Bd
        Dim bd As New Bd()
        ' Matrices 10 and 11 belong to course 1. Classes 1 and 2 are in 2014 and class 3 in 2013.
        ' Matrix 10 has parameters for both years and a MISI row for class 2.
        bd.X($"insert into D_Escola (PK_Escola, FK_Dre) values (1, {dre});" &
             "insert into C_Curso (PK_Curso, NomeExtenso, Codigo_Interno) values (1, '1º Ciclo', 100);" &
             "insert into C_MatrizCurricular (PK_MatrizCurricular, FK_Curso, FK_Disciplina, FK_GrupoOpcaoDisciplinar) values (10, 1, 1, 0), (11, 1, 2, 0); insert into C_DistribuicaoCurricular (PK_DistribuicaoCurricular, FK_MatrizCurricular, FK_Ano) values (100, 10, 5);" &
             "insert into M_Turma (PK_Turma, AnoLectivo, FK_Ano) values (1, 2014, 5), (2, 2014, 6), (3, 2013, 5);" &
             "insert into M_OfertaCurricular (PK_OfertaCurricular, FK_Turma, FK_MatrizCurricular) values (1, 1, 10), (2, 1, 11), (3, 2, 10), (4, 3, 10);" &
             "insert into D_DisciplinaTurmaMISI (FK_Turma, FK_MatrizCurricular) values (2, 10);" &
             "insert into C_ParametroCurriculoDisciplina (FK_MatrizCurricular, AnoLectivoParametro) values (10, 2014), (10, 2013)")
        bd.Correr("MoverTurmasPriCiclo2014ParaNovoDecretoLei", "RunClassesMigration", 2014)
        Return bd
    End Function

    <Fact>
    Public Sub MovesClassesOfTheYearOntoOneCloneOfTheirCourse()
        Dim bd = Preparada(1)
        ' The clone is course 2, with a suffixed name and Codigo_Interno 367.
        Assert.Equal("1º Ciclo - DL 91/2013 367", bd.Valor("select NomeExtenso || ' ' || Codigo_Interno from C_Curso where PK_Curso = 2"))
        Assert.Equal(2L, bd.Valor("select count(*) from C_Curso"))
        ' Distribution 100 is cloned as 101 onto a matrix of course 2.
        Assert.Equal(2L, bd.Valor("select FK_Curso from C_DistribuicaoCurricular join C_MatrizCurricular on FK_MatrizCurricular = PK_MatrizCurricular where PK_DistribuicaoCurricular = 101"))
        ' Offers 1 to 3, of the 2014 classes, point to course 2's matrices, while offer 4, of
        ' 2013, keeps course 1.
        Assert.Equal("2,2,2,1", bd.Valor("select group_concat(FK_Curso) from (select FK_Curso from M_OfertaCurricular join C_MatrizCurricular on FK_MatrizCurricular = PK_MatrizCurricular order by PK_OfertaCurricular)"))
        ' The MISI row now uses matrix 12, which takes matrix 10's place.
        Assert.Equal("12", bd.Valor("select group_concat(FK_MatrizCurricular) from D_DisciplinaTurmaMISI"))
        ' Only the 2014 parameter moves to matrix 12; the 2013 one keeps matrix 10.
        Assert.Equal("12,10", bd.Valor("select group_concat(FK_MatrizCurricular) from C_ParametroCurriculoDisciplina"))
        Assert.Contains("""ClassID"":2", Assert.Single(Bd.Mails()))
    End Sub

    <Fact>
    Public Sub LeavesSchoolOfAcoresUntouched()
        Dim bd = Preparada(6)
        Assert.Equal(1L, bd.Valor("select count(*) from C_Curso"))
        ' Offer 1 still uses matrix 10, and no mail is sent.
        Assert.Equal(10L, bd.Valor("select FK_MatrizCurricular from M_OfertaCurricular where PK_OfertaCurricular = 1"))
        Assert.Empty(Bd.Mails())
    End Sub

End Class
