''' <summary>
''' Checks that active offer teachers without events of their own get copies of the class's events
''' for the given year, created by the given user.
''' </summary>
Public Class CriaEventosNoHorarioParaOsProfessoresQueNaoLeccionamTests

    <Fact>
    Public Sub GivesClassEventsToActiveTeacherWithoutThem()
        Dim bd As New Bd()
        ' Teacher 44 is inactive (Activo 0) and gets nothing; teacher 41 has two events in 2016
        ' and one in 2017.
        bd.X("insert into M_Turma (PK_Turma, AnoLectivo, FK_Ano, Designacao) values (10, 2016, 7, 'A'); insert into C_MatrizCurricular (PK_MatrizCurricular, FK_Curso, FK_Disciplina, FK_GrupoOpcaoDisciplinar) values (100, 1, 5, 0); insert into M_OfertaCurricular (PK_OfertaCurricular, FK_Turma, FK_MatrizCurricular) values (200, 10, 100);" &
             "insert into M_OfertaTurno (PK_OfertaTurno, FK_OfertaCurricular, Numero) values (300, 200, 1); insert into M_OfertaProfessor (PK_OfertaProfessor, FK_OfertaTurno, FK_Professor, Activo) values (1, 300, 41, 1), (2, 300, 42, 1), (3, 300, 44, 0);" &
             "insert into H_Horario (Dia, HoraInicio, HoraTermo, NumeroTurno, GrupoApoio, FK_Professor, FK_Turma, FK_Disciplina, FK_GrupoOpcaoDisciplinar, FK_ActividadeNaoLectiva, FK_TipoDisciplina) values " &
             "('2016-10-03 00:00:00', '09:00', '10:00', 1, '', 41, 10, 5, 0, 0, 0), ('2016-10-04 00:00:00', '09:00', '10:00', 1, '', 41, 10, 5, 0, 0, 0), ('2017-10-04 00:00:00', '09:00', '10:00', 1, '', 41, 10, 5, 0, 0, 0)")
        bd.Correr("CriaEventosNoHorarioParaOsProfessoresQueNaoLeccionam", "Run", 2016, "admin", "")
        ' Teacher 41 keeps 3 rows, and teacher 42 gets only the two 2016 events because the 2017
        ' one is outside the year.
        Assert.Equal("41:3,42:2", bd.Valor("select group_concat(FK_Professor || ':' || n) from (select FK_Professor, count(*) n from H_Horario group by FK_Professor)"))
        Assert.Equal("admin", bd.Valor("select CreatedBy from H_Horario where FK_Professor = 42 limit 1"))
    End Sub

End Class
