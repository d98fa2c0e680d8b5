''' <summary>
''' Checks that Run for 2016 replaces teacher 99's event with one copy per active offer teacher,
''' keeping the room, and leaves the removed row in H_Horario_TMP.
''' </summary>
Public Class CorrigirRegistosDosHorariosTests

    <Fact>
    Public Sub CopiesEventToOfferTeachersAndDeletesIt()
        Dim bd As New Bd()
        ' Class 10, discipline 5 and turn 1 tie the events to offer turn 300, whose active
        ' teachers are 41 and 42; teacher 99 is not in the offer.
        bd.X("insert into M_Turma (PK_Turma, AnoLectivo, FK_Ano, Designacao) values (10, 2016, 7, 'A'); insert into C_MatrizCurricular (PK_MatrizCurricular, FK_Curso, FK_Disciplina, FK_GrupoOpcaoDisciplinar) values (100, 1, 5, 0); insert into M_OfertaCurricular (PK_OfertaCurricular, FK_Turma, FK_MatrizCurricular) values (200, 10, 100);" &
             "insert into M_OfertaTurno (PK_OfertaTurno, FK_OfertaCurricular, Numero) values (300, 200, 1); insert into M_OfertaProfessor (PK_OfertaProfessor, FK_OfertaTurno, FK_Professor, Activo) values (1, 300, 41, 1), (2, 300, 42, 1);" &
             "insert into H_Horario (PK_Horario, Dia, HoraInicio, HoraTermo, NumeroTurno, GrupoApoio, FK_Professor, FK_Turma, FK_Disciplina, FK_GrupoOpcaoDisciplinar, FK_ActividadeNaoLectiva, FK_Sala) values " &
             "(1, '2016-10-03 00:00:00', '09:00', '10:00', 1, '', 99, 10, 5, 0, 0, 7), (2, '2015-10-05 00:00:00', '09:00', '10:00', 1, '', 99, 10, 5, 0, 0, 7)")
        Assert.True(bd.Correr("CorrigirRegistosDosHorarios", "Run", 2016))
        Assert.Equal("41:7,42:7", bd.Valor("select group_concat(FK_Professor || ':' || FK_Sala) from (select * from H_Horario where Dia like '2016-10-03%' and PK_Horario <> 1 order by FK_Professor)"))
        ' Row 2 is dated in 2015, outside year 2016, and stays with teacher 99.
        Assert.Equal("2", bd.Valor("select group_concat(PK_Horario) from H_Horario where FK_Professor = 99"))
        ' Row 1, removed from the timetable, is the only row found in H_Horario_TMP.
        Assert.Equal(1L, bd.Valor("select PK_Horario from H_Horario_TMP"))
    End Sub

End Class
