''' <summary>
''' The planning recalculation is checked for the active year. It stores one JSON entry per shift
''' offer, with planned lessons summed over the periods and summaries counted inside the year.
''' Without an active year it logs the exception and stores nothing.
''' </summary>
Public Class RecalcularPlanificacaoTests

    <Fact>
    Public Sub StoresPlannedAndGivenLessonsPerOffer()
        Dim bd As New Bd()
        bd.X("insert into D_AnoLectivo (PK_AnoLectivo, Ano, Activo, P1DataInicio, P3DataFim) values (1, 2024, 1, '2024-09-01 00:00:00', '2025-06-30 00:00:00');" &
             "insert into M_Turma (PK_Turma, AnoLectivo) values (1, 2024); insert into M_OfertaCurricular (PK_OfertaCurricular, FK_Turma, FK_MatrizCurricular) values (1, 1, 7);" &
             "insert into M_OfertaTurno (PK_OfertaTurno, FK_OfertaCurricular, Previstas1P, Previstas2P) values (10, 1, 2, 3);" &
             "insert into P_ProfessorSumario (PK_ProfessorSumario, FK_OfertaTurno, DataSumario) values (1, 10, '2024-10-01 00:00:00'), (2, 10, '2025-07-15 00:00:00')")
        bd.Correr("RecalcularPlanificacao", "Run")
        ' Previstas is 2 + 3 = 5, since Previstas3P is unset. Dadas is 1 because the second
        ' summary falls after P3DataFim.
        Assert.Equal("[{""OfertaTurno"":10,""Previstas"":5,""Dadas"":1}]", bd.Valor("select Dados from Ficheiros where Id = 'Planificacao#2024'"))
    End Sub

    <Fact>
    Public Sub WithoutActiveYearLogsTheErrorOnly()
        Dim bd As New Bd()
        bd.X("insert into D_AnoLectivo (PK_AnoLectivo, Ano, Activo) values (1, 2023, 0)")
        bd.Correr("RecalcularPlanificacao", "Run")
        ' With only an inactive year, the exception name appears in Tipo of the log row created by
        ' 'Recalcular planificação'.
        Assert.Contains("IndexOutOfRangeException", CStr(bd.Valor("select Tipo from D_Log where CreatedBy = 'Recalcular planificação'")))
        Assert.Equal(0L, bd.Valor("select count(*) from Ficheiros"))
    End Sub

End Class
