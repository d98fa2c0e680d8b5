' Finds 2020 secondary enrolment lines whose matching grade in the student's active secondary
' qualification is blank, and emails the affected process numbers once. Two queries share one join
' chain: enrolment line, turn offer, curricular offer, class, curricular matrix and
' discipline-type correspondence in the basic database, then qualification, qualification grades
' and student identity in the Ident database. The queries differ only in their year-level filter,
' discipline types and grade column. The results are merged into one message, and a d_log row
' keyed by the task id is written at the end whether or not anything was found.
Imports GalmelioMais.Core
Imports GalmelioMais.Core.Shared
Imports GalmelioMais.Core.Extensions.Data

Public Class NotificaMatriculasErradasGestaoTurmaSecundario
    Public Sub Run()
        ' The same id is both the d_log lookup key and the value inserted at the end, so changing
        ' it makes the task run again.
        Dim idTask = "2d2e0496-32ce-4a87-8030-ba38dc6d32e2"
        Dim useLogs = SQL.Q(BdItem.Basico, "select * from d_log where tipo = '" & idTask & "'", SQL.EmptyParam).Rows.Count > 0
        If useLogs Then Exit Sub

        '--- regras 10.º ano
        Dim strListagensAux = "select i.numeroprocesso, m.FK_Aluno, pk_linhamatricula, mz.fk_disciplina, mz.FK_GrupoOpcaoDisciplinar," & _
                                                    " c.Fk_TipoDisciplina" & _
                                                    " from m_matricula m" & _
                                                    " join m_linhamatricula on PK_Matricula = FK_Matricula" & _
                                                    " join M_OfertaTurno on FK_OfertaTurno = PK_OfertaTurno" & _
                                                    " join M_OfertaCurricular oc on fk_ofertacurricular = pk_ofertacurricular" & _
                                                    " join M_Turma on oc.fk_turma = pk_turma	" & _
                                                    " join c_matrizcurricular mz on FK_MatrizCurricular = PK_MatrizCurricular" & _
                                                    " join C_CorrespondenciaTipoDisciplinasSecundario c" & _
                                                    " on PK_MatrizCurricular = c.Fk_MatrizCurricular" & _
                                                    " join " & SQL.GetBdName(BdItem.Ident) & ".dbo.D_HabilitacoesSecundario h" & _
                                                    " on m.FK_Aluno = h.FK_Aluno and h.Activo = 1" & _
                                                    " join " & SQL.GetBdName(BdItem.Ident) & ".dbo.D_HabilitacoesSecundarioNotas hd" & _
                                                    " on  " & _
                                                    "	h.PK_HabilitacoesSecundario = hd.FK_HabilitacoesSecundario and  " & _
                                                    "	hd.FK_Disciplina = mz.FK_Disciplina and  " & _
                                                    "	hd.FK_GrupoOpcaoDisciplinar = mz.FK_GrupoOpcaoDisciplinar and " & _
                                                    "	hd.FK_TipoDisciplina = c.Fk_TipoDisciplina" & _
                                                    " join " & SQL.GetBdName(BdItem.Ident) & ".dbo.I_IdentAluno I on m.fk_aluno = I.Pk_Identaluno" & _
                                                    " where AnoLectivo = 2020 and FK_Ano = 15 and c.Fk_TipoDisciplina in (1, 2, 3, 4, 5) and mz.FK_Disciplina not in (12, 1006)" & _
                                                    " and isnull(Nota10Ano, '') = ''"

        ' The 10.º ano rule keeps FK_Ano = 15 and discipline types 1 to 5, skips disciplines 12
        ' and 1006, and flags rows where isnull(Nota10Ano, '') = '', which catches both NULL and
        ' empty grades. Each row is one enrolment line, so a student with three blank disciplines
        ' appears three times.
        Dim listagemIncorrecta10Ano = SQL.Q(BdItem.Basico, strListagensAux, SQL.EmptyParam)

        '--- regras 11.º ano
        strListagensAux = "select i.numeroprocesso, m.FK_Aluno, pk_linhamatricula, mz.fk_disciplina, mz.FK_GrupoOpcaoDisciplinar," & _
                                                    " c.Fk_TipoDisciplina" & _
                                                    " from m_matricula m" & _
                                                    " join m_linhamatricula on PK_Matricula = FK_Matricula" & _
                                                    " join M_OfertaTurno on FK_OfertaTurno = PK_OfertaTurno" & _
                                                    " join M_OfertaCurricular oc on fk_ofertacurricular = pk_ofertacurricular" & _
                                                    " join M_Turma on oc.fk_turma = pk_turma	" & _
                                                    " join c_matrizcurricular mz on FK_MatrizCurricular = PK_MatrizCurricular" & _
                                                    " join C_CorrespondenciaTipoDisciplinasSecundario c" & _
                                                    " on PK_MatrizCurricular = c.Fk_MatrizCurricular" & _
                                                    " join " & SQL.GetBdName(BdItem.Ident) & ".dbo.D_HabilitacoesSecundario h" & _
                                                    " on m.FK_Aluno = h.FK_Aluno and h.Activo = 1" & _
                                                    " join " & SQL.GetBdName(BdItem.Ident) & ".dbo.D_HabilitacoesSecundarioNotas hd" & _
                                                    " on  " & _
                                                    "	h.PK_HabilitacoesSecundario = hd.FK_HabilitacoesSecundario and  " & _
                                                    "	hd.FK_Disciplina = mz.FK_Disciplina and  " & _
                                                    "	hd.FK_GrupoOpcaoDisciplinar = mz.FK_GrupoOpcaoDisciplinar and " & _
                                                    "	hd.FK_TipoDisciplina = c.Fk_TipoDisciplina" & _
                                                    " join " & SQL.GetBdName(BdItem.Ident) & ".dbo.I_IdentAluno I on m.fk_aluno = I.Pk_Identaluno" & _
                                                    " where AnoLectivo = 2020 and FK_Ano = 16 and c.Fk_TipoDisciplina in (1, 3) and mz.FK_Disciplina not in (12, 1006)" & _
                                                    " and isnull(Nota11Ano, '') = ''"

        ' The 11.º ano rule reuses the same string variable and joins, changing only FK_Ano to 16,
        ' the types to 1 and 3, and the grade column to Nota11Ano.
        Dim listagemIncorrecta11Ano = SQL.Q(BdItem.Basico, strListagensAux, SQL.EmptyParam)

        '--- envia email
        If listagemIncorrecta10Ano.Rows.Count > 0 OrElse listagemIncorrecta11Ano.Rows.Count > 0 Then
            ' AddRange only appends, so a process number returned by both queries can appear twice
            ' in the message body.
            Dim numeroProcessos = listagemIncorrecta10Ano.Distinct("numeroprocesso")
            numeroProcessos.AddRange(listagemIncorrecta11Ano.Distinct("numeroprocesso"))
            ' For example, process numbers 101 and 205 produce a body ending in "101, 205".
            Dim body = "Alunos com situação inválida nas matriculas de 2020/21: " & String.Join(", ", numeroProcessos)

            ' This is sent only when at least one query returned rows. With none, execution goes
            ' straight to the log insert, so the check is still not repeated.
            Email.Send("Validação de matriculas erradas gestão de turmas", body, Email.EMAILS.MisaRix)
        End If

        '---insere log
        SQL.Q(BdItem.Basico, "insert into d_log (tipo) values ('" & idTask & "')", SQL.EmptyParam)
    End Sub
End Class
