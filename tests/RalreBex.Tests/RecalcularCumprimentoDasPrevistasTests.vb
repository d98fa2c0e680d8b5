Public Class RecalcularCumprimentoDasPrevistasTests

    ' Two teachers, one class directed by teacher 1; offer 10 (teacher 1) plans 2/2/1 lessons, offer 20 (teacher 2) plans 4 in P1.
    ' Summaries: offer 10 in P1, in P2 and in a gap between periods; offer 20 in P1 and in P3 (where it plans none).
    Private Shared Function Preparar(semestres As Integer, Optional mudancas As String = Nothing) As Bd
        Dim bd As New Bd()
        bd.X("insert into D_AnoLectivo (PK_AnoLectivo, Ano, Activo, P1DataInicio, P1DataFim, P2DataInicio, P2DataFim, P3DataInicio, P3DataFim) values (1, 2024, 1, '2024-09-01 00:00:00', '2024-12-15 00:00:00', '2025-01-05 00:00:00', '2025-03-31 00:00:00', '2025-04-10 00:00:00', '2025-06-30 00:00:00');" &
             "insert into D_Escola (PK_Escola, UsaSemestres, AnoInicialSemestres) values (1, " & semestres & ", 2024);" &
             "insert into P_Professor (PK_Professor, Nome) values (1, 'Ana'), (2, 'Rui'); insert into M_Turma (PK_Turma, AnoLectivo, FK_ProfessorDirectorTurma) values (1, 2024, 1);" &
             "insert into C_MatrizCurricular (PK_MatrizCurricular, FK_Disciplina) values (7, 300), (8, 301); insert into M_OfertaCurricular (PK_OfertaCurricular, FK_Turma, FK_MatrizCurricular) values (1, 1, 7), (2, 1, 8);" &
             "insert into M_OfertaTurno (PK_OfertaTurno, FK_OfertaCurricular, Previstas1P, Previstas2P, Previstas3P) values (10, 1, 2, 2, 1), (20, 2, 4, 0, 0);" &
             "insert into M_OfertaProfessor (PK_OfertaProfessor, FK_OfertaTurno, FK_Professor) values (1, 10, 1), (2, 20, 2);" &
             "insert into P_ProfessorSumario (PK_ProfessorSumario, FK_Turma, FK_Disciplina, FK_OfertaTurno, FK_ProfessorQueFoiSubstituido, FK_DisciplinaQueFoiSubstituida, FK_OfertaTurnoDiscSubstituida, DataSumario, HoraInicio, HoraTermo) values (1, 1, 300, 10, 0, 0, 0, '2024-10-01 00:00:00', '09:00', '10:00'), (2, 1, 300, 10, 0, 0, 0, '2025-02-03 00:00:00', '09:00', '10:00')," &
             "(3, 1, 300, 10, 0, 0, 0, '2025-01-02 00:00:00', '09:00', '10:00'), (4, 1, 301, 20, 0, 0, 0, '2024-10-02 00:00:00', '09:00', '10:00'), (5, 1, 301, 20, 0, 0, 0, '2025-05-02 00:00:00', '09:00', '10:00');" &
             "insert into P_ProfessorPresenteSumario (PK_ProfessorPresenteSumario, FK_ProfessorSumario, FK_Professor) values (1, 1, 1), (2, 2, 1), (3, 3, 1), (4, 4, 2), (5, 5, 2);" &
             "insert into P_ProfessorFalta (PK_ProfessorFalta, FK_Professor, Aplicacao, Dia) values (1, 1, 'Outra', '2024-11-05 00:00:00')")
        If mudancas IsNot Nothing Then bd.X(mudancas)
        bd.Correr("RecalcularCumprimentoDasPrevistas", "Run")
        Return bd
    End Function

    <Fact>
    Public Sub CountsSummariesInsidePlannedPeriods()
        Dim bd = Preparar(0)
        ' 3 of 9 planned lessons given in their periods; an absence of another application is no red line.
        Dim escola = CStr(bd.Valor("select Dados from Ficheiros where Id = 'CumprimentoDePrevistas#2024'"))
        Assert.Contains("""percentagemRedLine"":0", escola)
        Assert.Contains("""%"":33.33", escola)
        ' Ana: 2 of 5; Rui: 1 of 4.
        Dim professores = CStr(bd.Valor("select Dados from Ficheiros where Id = 'CumprimentoDePrevistasProfessor#2024'"))
        Assert.Matches("""1"":\{[^}]*""percentagemRedLine"":0,""dSource"":\{""%"":40\}", professores)
        Assert.Matches("""2"":\{[^}]*""percentagemRedLine"":0,""dSource"":\{""%"":25\}", professores)
    End Sub

    <Fact>
    Public Sub ClassPlanCountsSummariesOfThatClass()
        ' The class plans 1 lesson in P3, where Ana gave summary 5 (of offer 20, which plans none there).
        Dim bd = Preparar(0, "update M_Turma set Previstas3P = 1; update P_ProfessorPresenteSumario set FK_Professor = 1 where PK_ProfessorPresenteSumario = 5")
        Assert.Contains("""%"":40", CStr(bd.Valor("select Dados from Ficheiros where Id = 'CumprimentoDePrevistas#2024'")))
        Assert.Matches("""1"":\{[^}]*""dSource"":\{""%"":50\}", CStr(bd.Valor("select Dados from Ficheiros where Id = 'CumprimentoDePrevistasProfessor#2024'")))
    End Sub

    <Fact>
    Public Sub SemesterSchoolWithoutPlanStoresZero()
        Dim bd = Preparar(1, "update M_OfertaTurno set Previstas1P = 0, Previstas2P = 0")
        Assert.Contains("""%"":0}", CStr(bd.Valor("select Dados from Ficheiros where Id = 'CumprimentoDePrevistas#2024'")))
        Dim professores = CStr(bd.Valor("select Dados from Ficheiros where Id = 'CumprimentoDePrevistasProfessor#2024'"))
        Assert.Matches("""1"":\{[^}]*""dSource"":\{""%"":0\}", professores)
        Assert.Matches("""2"":\{[^}]*""dSource"":\{""%"":0\}", professores)
    End Sub

    <Fact>
    Public Sub SemesterSchoolCountsWholeYearAgainstSemesterPlan()
        Dim bd = Preparar(1)
        ' The semesters plan 2+2 and 4+0 lessons: 5 summaries of the year over 8.
        Assert.Contains("""%"":62.5", CStr(bd.Valor("select Dados from Ficheiros where Id = 'CumprimentoDePrevistas#2024'")))
        ' Only Ana directs the class: 3 of her summaries over its 8 planned lessons.
        Assert.Matches("""1"":\{[^}]*""dSource"":\{""%"":37.5\}", CStr(bd.Valor("select Dados from Ficheiros where Id = 'CumprimentoDePrevistasProfessor#2024'")))
    End Sub

End Class
