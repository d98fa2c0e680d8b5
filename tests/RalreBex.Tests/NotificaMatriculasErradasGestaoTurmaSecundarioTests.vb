''' <summary>
''' Checks that two runs send a single mail naming, by process number, the students with invalid
''' secondary enrolments of a year.
''' </summary>
Public Class NotificaMatriculasErradasGestaoTurmaSecundarioTests

    <Fact>
    Public Sub MailsEmptyGradesOfEachYearOnce()
        Dim bd As New Bd()
        ' Student 1 (class 2, year 15) has an empty Nota10Ano, student 2 (class 3, year 16) has
        ' '14', and student 3 is in a 2019 class with a NULL grade. Each enrolment reaches its
        ' matrix through line, turn and offer.
        bd.X("insert into M_Turma (PK_Turma, AnoLectivo, FK_Ano) values (2, 2020, 15), (3, 2020, 16), (4, 2019, 15); insert into M_Matricula (PK_Matricula, FK_Turma, FK_Aluno) values (10, 2, 1), (20, 3, 2), (30, 4, 3);" &
             "insert into M_OfertaCurricular (PK_OfertaCurricular, FK_Turma, FK_MatrizCurricular) values (10, 2, 300), (20, 3, 400), (30, 4, 300); insert into M_OfertaTurno (PK_OfertaTurno, FK_OfertaCurricular, Numero) values (10, 10, 1), (20, 20, 1), (30, 30, 1);" &
             "insert into M_LinhaMatricula (PK_LinhaMatricula, FK_Matricula, FK_OfertaTurno) values (10, 10, 10), (20, 20, 20), (30, 30, 30); insert into C_MatrizCurricular (PK_MatrizCurricular, FK_Curso, FK_Disciplina, FK_GrupoOpcaoDisciplinar) values (300, 10, 50, 0), (400, 10, 60, 0);" &
             "insert into C_CorrespondenciaTipoDisciplinasSecundario (Fk_MatrizCurricular, Fk_TipoDisciplina) values (300, 1), (400, 3); insert into D_HabilitacoesSecundario (PK_HabilitacoesSecundario, FK_Aluno, Activo) values (1, 1, 1), (2, 2, 1), (3, 3, 1);" &
             "insert into D_HabilitacoesSecundarioNotas (FK_HabilitacoesSecundario, FK_Disciplina, FK_GrupoOpcaoDisciplinar, FK_TipoDisciplina, Nota10Ano) values (1, 50, 0, 1, ''), (2, 60, 0, 3, '14'), (3, 50, 0, 1, null);" &
             "insert into I_IdentAluno (PK_IdentAluno, NumeroProcesso) values (1, 1001), (2, 2002), (3, 3003)")
        bd.Correr("NotificaMatriculasErradasGestaoTurmaSecundario", "Run")
        bd.Correr("NotificaMatriculasErradasGestaoTurmaSecundario", "Run")
        ' The second run must not add a mail.
        Dim mail = Assert.Single(Bd.Mails())
        Assert.Contains("Subject: Validação de matriculas erradas gestão de turmas", mail)
        ' AnoLectivo 2020 is shown as "2020/21", and the numbers come from I_IdentAluno.
        Assert.EndsWith("Alunos com situação inválida nas matriculas de 2020/21: 1001, 2002", mail)
    End Sub

End Class
