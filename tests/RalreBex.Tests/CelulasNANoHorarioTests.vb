''' <summary>
''' Checks that Notify mails the classes with empty timetable cells only once, and that SolveProblem
''' detaches one class's cells by negating their class key.
''' </summary>
Public Class CelulasNANoHorarioTests

    Private Shared Function BdComCelulas() As Bd
        Dim bd As New Bd()
        ' Only row 1 of class 10 is expected in the report; class 11's rows differ by a
        ' discipline, an August date or a NULL GrupoApoio.
        bd.X("insert into M_Turma (PK_Turma, AnoLectivo, FK_Ano, Designacao) values (10, 2016, 7, 'A'), (11, 2016, 8, 'B'); insert into H_Horario (PK_Horario, Dia, FK_Turma, FK_Disciplina, FK_ActividadeNaoLectiva, GrupoApoio) values " &
             "(1, '2016-10-03 00:00:00', 10, 0, 0, ''), (2, '2016-10-03 00:00:00', 11, 5, 0, ''), (3, '2016-08-01 00:00:00', 11, 0, 0, ''), (4, '2016-10-03 00:00:00', 11, 0, 0, NULL)")
        Return bd
    End Function

    <Fact>
    Public Sub NotifyMailsClassesWithEmptyCellsOnce()
        Dim bd = BdComCelulas()
        bd.Correr("CelulasNANoHorario", "Notify")
        ' The second Notify must add no mail; the listed "7-A" comes from FK_Ano 7 and Designacao
        ' 'A'.
        bd.Correr("CelulasNANoHorario", "Notify")
        Dim mail = Assert.Single(Bd.Mails())
        Assert.Contains("Subject: Horarios com n/a's", mail)
        Assert.EndsWith(vbCrLf & "7-A", mail)
    End Sub

    <Fact>
    Public Sub SolveProblemNegatesTheClassCells()
        Dim bd = BdComCelulas()
        bd.Correr("CelulasNANoHorario", "SolveProblem", 10)
        Assert.Equal(-10L, bd.Valor("select FK_Turma from H_Horario where PK_Horario = 1"))
        Assert.Equal("TASK_CelulasNANoHorario", bd.Valor("select ModifiedBy from H_Horario where PK_Horario = 1"))
        ' All three rows of class 11 keep their class key, so only the given class is touched.
        Assert.Equal(3L, bd.Valor("select count(*) from H_Horario where FK_Turma = 11"))
    End Sub

End Class
