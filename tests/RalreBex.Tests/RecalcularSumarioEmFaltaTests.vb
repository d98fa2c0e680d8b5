''' <summary>
''' Missing summaries per teacher are checked. Each summary carries the class, subject, day and
''' start time of a timetable row. A timetable row from the year's start with no matching summary
''' counts as missing for its teacher, and teachers with nothing missing are left out of the stored
''' list.
''' </summary>
Public Class RecalcularSumarioEmFaltaTests

    <Fact>
    Public Sub StoresMissingSummariesPerTeacher()
        Dim bd As New Bd()
        ' Ana's two lessons are summarised; Rui has three, one summarised, and one more after the year's end (30 August).
        bd.X("insert into D_AnoLectivo (PK_AnoLectivo, Ano, Activo, P1DataInicio) values (1, 2024, 1, '2024-09-01 00:00:00');" &
             "insert into P_Professor (PK_Professor, Nome) values (1, 'Ana'), (2, 'Rui'); insert into M_Turma (PK_Turma, AnoLectivo) values (1, 2024);" &
             "insert into H_Horario (PK_Horario, FK_Turma, FK_Disciplina, FK_Professor, FK_ActividadeNaoLectiva, Dia, HoraInicio) values " &
             "(1, 1, 300, 1, 0, '2024-09-10 00:00:00', '09:00'), (2, 1, 300, 1, 0, '2024-09-11 00:00:00', '09:00'), (3, 1, 301, 2, 0, '2024-09-10 00:00:00', '10:00')," &
             "(4, 1, 301, 2, 0, '2024-09-11 00:00:00', '10:00'), (5, 1, 301, 2, 0, '2024-09-12 00:00:00', '10:00'), (6, 1, 301, 2, 0, '2025-09-02 00:00:00', '10:00');" &
             "insert into P_ProfessorSumario (PK_ProfessorSumario, FK_Turma, FK_Disciplina, DataSumario, HoraInicio) values " &
             "(1, 1, 300, '2024-09-10 00:00:00', '09:00'), (2, 1, 300, '2024-09-11 00:00:00', '09:00'), (3, 1, 301, '2024-09-11 00:00:00', '10:00')")
        bd.Correr("RecalcularSumarioEmFalta", "Run")
        ' Ana has both lessons summarised, so she is absent. Of Rui's in-year rows 3, 4 and 5,
        ' only row 4 has a summary, giving 2.
        Assert.Equal("[{""idProfessor"":2,""professor"":""Rui"",""numSumariosEmFalta"":2}]", bd.Valor("select Dados from Ficheiros where Id = 'SumariosEmFalta#2024'"))
    End Sub

End Class
