Imports GalmelioServices.DALDTOs

Public Class HorariosOrfaosListarTests

    ''' <summary>
    ''' The full class name that every test class in this file passes to Correr.
    ''' </summary>
    Public Const Classe As String = "Regular.Aux.HorariosRelacionadosComTurmasInexistentes"

    ''' <summary>
    ''' Classes 1, 2 (no timetable) and 4 of school 1, class 3 of school 2; timetable rows of class 1
    ''' (10 and 11 share a slot), of deleted classes 99 and 98 (created before 2013/08) and of class 0.
    ''' </summary>
    Public Shared Function Preparar() As Bd
        Dim bd As New Bd()
        ' Year 5's name '1.º ano' is joined with Designacao to name a class. Classes 1 to 3 share
        ' a CreatedBy marker that class 4 ('admin') lacks. Row 12 has FK_Sala 0.
        bd.X("insert into D_NomeAnoEscolar (PK_NomeAnoEscolar, FK_NivelEnsino, Nome) values (5, 1, '1.º ano'), (6, 1, '2.º ano');" &
             "insert into M_Turma (PK_Turma, AnoLectivo, FK_Ano, Designacao, FK_Escola, CreatedBy) values (1, 2024, 5, 'A', 1, 'MoverTurmasPriCiclo2013ParaNovoDecretoLei'), (2, 2024, 6, 'B', 1, 'MoverTurmasPriCiclo2013ParaNovoDecretoLei')," &
             " (3, 2024, 5, 'C', 2, 'MoverTurmasPriCiclo2013ParaNovoDecretoLei'), (4, 2024, 5, 'D', 1, 'admin');" &
             "insert into D_Disciplina (PK_Disciplina, Sigla, NomeExtenso) values (30, 'PORT', 'Português'); insert into D_Sala (PK_Sala, Abreviatura) values (4, 'S4'); insert into P_Professor (PK_Professor, Nome) values (7, 'Rita Sousa'), (8, 'Jorge Lima');" &
             "insert into H_Horario (PK_Horario, Dia, HoraInicio, HoraTermo, NumeroTurno, GrupoApoio, FK_Professor, FK_Turma, FK_Disciplina, FK_GrupoOpcaoDisciplinar, FK_ActividadeNaoLectiva, FK_Sala, FK_TipoDisciplina, CreatedOn) values " &
             "(10, '2024-10-07 00:00:00', '09:00', '09:50', 0, '', 7, 1, 30, 0, 0, 4, 0, '2024-09-01 00:00:00'), (11, '2024-10-07 00:00:00', '09:00', '09:50', 0, '', 8, 1, 30, 0, 0, 4, 0, '2024-09-01 00:00:00')," &
             "(12, '2024-10-08 00:00:00', '10:00', '10:50', 0, '', 7, 1, 30, 0, 0, 0, 0, '2024-09-01 00:00:00'), (13, '2024-10-07 00:00:00', '09:00', '09:50', 0, '', 7, 99, 30, 0, 0, 4, 0, '2024-09-01 00:00:00')," &
             "(14, '2024-10-07 00:00:00', '09:00', '09:50', 0, '', 7, 0, 30, 0, 0, 4, 0, '2024-09-01 00:00:00'), (15, '2012-10-07 00:00:00', '09:00', '09:50', 0, '', 7, 98, 30, 0, 0, 4, 0, '2012-09-01 00:00:00')")
        Return bd
    End Function

    <Fact>
    Public Sub ListsOnlyRowsOfDeletedClassesSinceCutOff()
        Dim bd = Preparar()
        ' Called with no dates, the result maps PK_Horario to FK_Turma and holds only row 13; row
        ' 14 (class 0) and row 15 (2012) are left out.
        Dim orfaos = DirectCast(bd.Correr(Classe, "ListarHorarioOrfaos"), IDictionary(Of Integer, Integer))
        Assert.Equal(99, Assert.Single(orfaos).Value)
        Assert.Equal(13, orfaos.Keys.Single())
        ' Given a 2012 range, row 15 is found and mapped to its class 98.
        Assert.Equal(98, DirectCast(bd.Correr(Classe, "ListarHorarioOrfaos", #1/1/2012#, #12/31/2012#), IDictionary(Of Integer, Integer))(15))
        ' The first orphan class gets the label "Horário 0".
        Assert.Equal("Horário 0", DirectCast(bd.Correr(Classe, "ListarNomesHorariosOrfaos"), Dictionary(Of Integer, String))(99))
        ' Returns True because row 13 exists.
        Assert.True(CBool(bd.Correr(Classe, "ListarSeHaCasos")))
        ' A second row of class 99 keeps its label; class 97 gets the next.
        bd.X("insert into H_Horario (PK_Horario, FK_Turma, CreatedOn) values (16, 99, '2024-09-01 00:00:00'), (17, 97, '2024-09-01 00:00:00')")
        Dim nomes = DirectCast(bd.Correr(Classe, "ListarNomesHorariosOrfaos"), Dictionary(Of Integer, String))
        Assert.Equal({"Horário 0", "Horário 1"}, {nomes(99), nomes(97)})
    End Sub

End Class

Public Class HorariosOrfaosListarHorarioDaTurmaTests

    <Fact>
    Public Sub GroupsRowsOfSameSlotWithNames()
        Dim bd = HorariosOrfaosListarTests.Preparar()
        ' Rows 10 and 11 share day and hours, so they return as one entry whose Agrupado holds
        ' both teachers; row 12 is the second entry.
        Dim aulas = DirectCast(bd.Correr(HorariosOrfaosListarTests.Classe, "ListarHorarioDaTurma", 1, #10/1/2024#, #10/31/2024#), List(Of DTOHorario))
        Assert.Equal(2, aulas.Count)
        Assert.Equal({"Rita Sousa", "Jorge Lima"}, aulas(0).Agrupado.Select(Function(a) a.Professor))
        ' The discipline Sigla, the room Abreviatura and the year name plus designation fill these
        ' fields.
        Assert.Equal({"PORT", "S4", "1.º ano A"}, {aulas(0).Disciplina, aulas(0).Sala, aulas(0).NomeAnoTurma})
        ' Row 12 has FK_Sala 0, which matches no room, so the room shows "n/a".
        Assert.Equal({12, "n/a"}, {CObj(aulas(1).PK_Horario), aulas(1).Sala})
        ' Class 0 yields an empty list, even though row 14 has class key 0.
        Assert.Empty(DirectCast(bd.Correr(HorariosOrfaosListarTests.Classe, "ListarHorarioDaTurma", 0, #10/1/2024#, #10/31/2024#), List(Of DTOHorario)))
    End Sub

End Class

Public Class HorariosOrfaosApagarCasosTests

    <Fact>
    Public Sub LogsThenDeletesOrphans()
        Dim bd = HorariosOrfaosListarTests.Preparar()
        ' Only row 13 is deleted; row 14 (class 0), row 15 (2012) and the rows of existing classes
        ' stay.
        bd.Correr(HorariosOrfaosListarTests.Classe, "ApagarCasos", "ana", "10.0.0.5")
        Assert.Equal("10,11,12,14,15", bd.Valor("select group_concat(PK_Horario) from H_Horario"))
        ' The log lists each deleted row on its own line, starting with its key.
        Assert.Contains(vbCrLf & "13;", CStr(bd.Valor("select Descricao from D_Log where Tipo = '3F3F9278-3355-4370-98E9-D579660803CF'")))
        bd.Correr(HorariosOrfaosListarTests.Classe, "ApagarCasos", "ana", "10.0.0.5")
        ' With no orphans left, the second call writes no further log row.
        Assert.Equal(1L, bd.Valor("select count(*) from D_Log"))
    End Sub

End Class

Public Class HorariosOrfaosGravarTests

    <Fact>
    Public Sub MovesTimetableToNewNegativeKeysThenToAnotherClass()
        Dim bd = HorariosOrfaosListarTests.Preparar()
        ' Row 20 gives class 2 a timetable of its own.
        bd.X("insert into H_Horario (PK_Horario, FK_Turma) values (20, 2)")
        bd.Correr(HorariosOrfaosListarTests.Classe, "GravarHorarioDaTurmaComoOrfao", 1)
        bd.Correr(HorariosOrfaosListarTests.Classe, "GravarHorarioDaTurmaComoOrfao", 2)
        ' Class 1's three rows end with class key -1 and class 2's row with -2, while their
        ' primary keys stay the same.
        Assert.Equal("10:-1,11:-1,12:-1,20:-2", bd.Valor("select group_concat(PK_Horario || ':' || FK_Turma) from H_Horario where PK_Horario in (10, 11, 12, 20)"))
        bd.Correr(HorariosOrfaosListarTests.Classe, "GravarHorariosDumaTurmaParaOutra", -1, 4)
        ' Moving class -1 to class 4 carries all three rows and leaves ModifiedBy empty.
        Assert.Equal(3L, bd.Valor("select count(*) from H_Horario where FK_Turma = 4 and ModifiedBy = ''"))
    End Sub

End Class

Public Class HorariosOrfaosTurmasPriCicloTests

    <Fact>
    Public Sub SplitsMovedClassesOfSchoolByTimetable()
        Dim bd = HorariosOrfaosListarTests.Preparar()
        ' For school 1 in 2024, class 1 has timetable rows and class 2 has none; class 3 (school
        ' 2) and class 4 (created by 'admin') appear in neither list.
        Assert.Equal(1, DirectCast(bd.Correr(HorariosOrfaosListarTests.Classe, "ListarTurmasPriCicloComHorario", 2024, 1), List(Of DTOTurmas)).Single().PK_Turma)
        Assert.Equal(2, DirectCast(bd.Correr(HorariosOrfaosListarTests.Classe, "ListarTurmasPriCicloSemHorario", 2024, 1), List(Of DTOTurmas)).Single().PK_Turma)
    End Sub

End Class

Public Class HorariosOrfaosRemocaoDoDocenteTests

    <Fact>
    Public Sub NegatesTeacherKeysOfClass()
        Dim bd = HorariosOrfaosListarTests.Preparar()
        bd.Correr(HorariosOrfaosListarTests.Classe, "GravarRemocaoDoDocenteDoHorario", 1, "ana", "10.0.0.5")
        ' Each teacher key of class 1 is negated in place, 7 becoming -7, and ModifiedBy records
        ' the user followed by the last argument in brackets.
        Assert.Equal("-7,-8,-7", bd.Valor("select group_concat(FK_Professor) from H_Horario where FK_Turma = 1"))
        Assert.Equal(3L, bd.Valor("select count(*) from H_Horario where ModifiedBy = 'ana (10.0.0.5)'"))
    End Sub

End Class
