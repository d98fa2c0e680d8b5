' Detects timetable cells in H_Horario that belong to a class but have no subject, no non-teaching
' activity and no support group, and are dated after a fixed cutoff. Notify mails the affected
' classes as year-designation labels, and the task log decides whether it runs and records the run
' afterwards. SolveProblem detaches one class's cells by negating their keys.
Imports GalmelioDal

Imports GalmelioServices.EnsinoBasico
Imports GalmelioMais.Core.Shared
Imports GalmelioMais.Core.Extensions.Data
Imports GalmelioMais.Core
Imports GalmelioDal.DALENSINOBASICO
Public Class CelulasNANoHorario

    Private Const TaskID As String = "47557ce5-b39d-4404-aab5-e8b0e15e0212"

    Public Shared Sub Notify()
        Dim log As New LogService(TaskID, "")

        ' A refused run exits before SetLog below and is not recorded, while a run with no
        ' matching cells still reaches SetLog.
        If log.CanRunTask(TaskID) = False Then Exit Sub

        Using table As DataTable = SQL.Q(BdItem.DB9, "select * from H_Horario where isnull(FK_Disciplina, 0) = 0 and isnull(FK_Turma,0) <> 0 and ISNULL(FK_ActividadeNaoLectiva,0) = 0 and GrupoApoio = '' and Dia > '20160901'", SQL.EmptyParam)

            If table.Rows.Count > 0 Then

                Dim turmas = table.Distinct("FK_Turma")

                Dim collTurmas As TurmaCollection = New TurmaCollection().Where(DALENSINOBASICO.Turma.Columns.Pk_Turma, SubSonic.Comparison.In, turmas).Load()
                Dim names = collTurmas.Select(Function(x) x.Fk_Ano & "-" & x.Designacao)

                Email.Send("Horarios com n/a's", String.Join(";", names.ToArray), Email.EMAILS.MisaRix)

            End If

        End Using

        log.SetLog(TaskID)

    End Sub


    Public Shared Sub SolveProblem(idTurma As Integer)

        Dim table As DataTable = SQL.Q(BdItem.DB9, "select * from H_Horario where isnull(FK_Disciplina, 0) = 0 and isnull(FK_Turma,0) = " & idTurma & " and ISNULL(FK_ActividadeNaoLectiva,0) = 0 and GrupoApoio = '' and Dia > '20160901'", SQL.EmptyParam)

        Dim lista As New List(Of String)

        For Each Line As DataRow In table.Rows

            Dim pkHorario = Line.Try(DALIDENT.Horario.Columns.Pk_Horario, 0)
            Dim fk_turma = Line.Try(DALIDENT.Horario.Columns.Fk_Turma, 0)
            Dim fk_disciplina = Line.Try(DALIDENT.Horario.Columns.Fk_Disciplina, 0)

            ' Negating the keys, e.g. class 12 becomes -12, keeps the row but drops it from the
            ' nonzero-class filter above. All statements go to SQL.X as one batch, which is empty
            ' text when the class has no such cells.
            lista.Add("update h_horario set fk_turma = -" & fk_turma & ", fk_disciplina = -" & fk_disciplina & ", modifiedby = 'TASK_CelulasNANoHorario', modifiedon = GETDATE()  where pk_horario = " & Line.Try(DALIDENT.Horario.Columns.Pk_Horario, 0))

        Next

        SQL.X(BdItem.DB9, String.Join("; ", lista), SQL.EmptyParam)

    End Sub

End Class
