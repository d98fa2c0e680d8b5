''' <summary>
''' Checks that support-session absences without a summary link raise one telemetry event and a log
''' row, and that the correction logs every unlinked absence and then links only the one matching a
''' summary.
''' </summary>
Public Class NotificacaoDeFaltasRunTests

    ''' <summary>
    ''' Events are written to telemetry.jsonl in the application base folder, one JSON object per
    ''' line.
    ''' </summary>
    Public Shared ReadOnly Telemetria As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "telemetry.jsonl")

    ''' <summary>
    ''' The active year 2024/25, its school, a support sheet with one summary, and three absences:
    ''' 1 matches the summary, 2 matches none, 3 is already linked.
    ''' </summary>
    Public Shared Function Preparar() As Bd
        Dim bd As New Bd()
        ' Absence 1 has the student, discipline, date and hours of summary 70 (teacher 7, group
        ' G1, as on ficha 1). Absence 2 has key 0 and a date with no summary. Absence 3 already
        ' points to 55.
        bd.X("insert into D_Escola (PK_Escola, Nif, NomeEscola) values (1, '600000001', 'Escola do Vale');" &
             "insert into D_AnoLectivo (PK_AnoLectivo, Ano, Activo, P1DataInicio, P1DataFim, P2DataInicio, P2DataFim, P3DataInicio, P3DataFim) values (1, 2024, 1, '2024-09-12 00:00:00', '2024-12-17 00:00:00', '2025-01-06 00:00:00', '2025-04-04 00:00:00', '2025-04-22 00:00:00', '2025-06-30 00:00:00');" &
             "insert into A_FichaApoio (PK_FichaApoio, FK_Aluno, Fk_Disciplina, FK_ProfessorApoio, Grupo, AnoLectivo) values (1, 501, 30, 7, 'G1', 2024);" &
             "insert into A_SumarioApoioIndividual (PK_SumarioApoioIndividual, FK_Disciplina, FK_Professor, Grupo, DataSumario, HoraInicio, HoraTermo) values (70, 30, 7, 'G1', '2024-10-10 00:00:00', '10:00', '10:50');" &
             "insert into A_SumarioFaltaApoioIndividual (PK_SumarioFaltaApoioIndividual, FK_Aluno, FK_Disciplina, DataFalta, HoraInicio, HoraTermo, FK_SumarioApoio) values " &
             "(1, 501, 30, '2024-10-10 00:00:00', '10:00', '10:50', null), (2, 501, 30, '2024-10-17 00:00:00', '10:00', '10:50', 0), (3, 501, 30, '2024-10-03 00:00:00', '10:00', '10:50', 55)")
        ' Deleting the file leaves only the events of this test's own runs.
        If IO.File.Exists(Telemetria) Then IO.File.Delete(Telemetria)
        Return bd
    End Function

    <Fact>
    Public Sub SendsEventOnlyWhenAbsencesLackSummaryOnceIn60Days()
        Dim bd = Preparar()
        bd.Correr("NotificacaoDeFaltasDeApoiosIndividuaisSemFKSumario", "Run")
        ' A second run right after the first must add no line.
        bd.Correr("NotificacaoDeFaltasDeApoiosIndividuaisSemFKSumario", "Run")
        Dim evento = Assert.Single(IO.File.ReadAllLines(Telemetria))
        Assert.Contains("""Evento"":""FaltasApoioIndividualSemSumario""", evento)
        ' The event carries the school's NIF and name from D_Escola.
        Assert.Contains("{""NIF"":""600000001"",""NomeEscola"":""Escola do Vale""}", evento)
        Assert.Equal(1L, bd.Valor("select count(*) from D_Log where Tipo = '27BC579B-9906-4644-88CA-17E64ADB836F'"))

        bd = Preparar()
        ' With every absence linked, no telemetry file is written, yet the log row still appears.
        bd.X("update A_SumarioFaltaApoioIndividual set FK_SumarioApoio = 70")
        bd.Correr("NotificacaoDeFaltasDeApoiosIndividuaisSemFKSumario", "Run")
        Assert.False(IO.File.Exists(Telemetria))
        Assert.Equal(1L, bd.Valor("select count(*) from D_Log where Tipo = '27BC579B-9906-4644-88CA-17E64ADB836F'"))
    End Sub

End Class

Public Class NotificacaoDeFaltasRunCorrectionTests

    <Fact>
    Public Sub LogsUnlinkedThenLinksOnlyMatchingSummary()
        Dim bd = NotificacaoDeFaltasRunTests.Preparar()
        ' Corrects year 2024 as user 'ana'.
        bd.Correr("NotificacaoDeFaltasDeApoiosIndividuaisSemFKSumario", "RunCorrection", 2024, "ana", "10.0.0.5")
        Dim falta = bd.Q("select FK_SumarioApoio, ModifiedBy from A_SumarioFaltaApoioIndividual order by PK_SumarioFaltaApoioIndividual").Rows
        ' Absence 1 gets summary 70 and a 50-character ModifiedBy text.
        Assert.Equal(70L, falta(0)(0))
        Assert.Equal("Faltas de apoios individuais sem relação a um sumá", falta(0)(1))
        ' Absence 2 keeps 0 because no summary matches it, and absence 3 keeps 55.
        Assert.Equal(0L, falta(1)(0))
        Assert.Equal(55L, falta(2)(0))
        ' The log holds lines starting "key;student;discipline;" for absences 1 and 2, including
        ' absence 1, which is linked later in the run, and none for absence 3.
        Dim log = CStr(bd.Valor("select Descricao from D_Log where Tipo = 'DE6016C5-D4D0-4D66-ADC2-AB61EA193375' and CreatedBy = 'ana'"))
        Assert.Contains(vbCrLf & "1;501;30;", log)
        Assert.Contains(vbCrLf & "2;501;30;", log)
        Assert.DoesNotContain(vbCrLf & "3;", log)
    End Sub

End Class
