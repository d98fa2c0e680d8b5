' Stand-in for the framework's summaries service: the timetable's lessons that have no summary.
Imports GalmelioMais.Core
Imports GalmelioMais.Core.Extensions.Data
Imports GalmelioMais.Core.Shared

Namespace GalmelioServices.GLOBAL_

    Public Class SumariosService

        Public Class EventoEmFalta
            Public Property ProfessorId As Integer
            Public Property Professor As String
        End Class

        ''' <summary>
        ''' The timetable events of the year's classes between the two dates (of one teacher, or of all
        ''' when idProfessor is 0; non-teaching activities only when asked) that have no summary of the
        ''' same class, subject, day and start time.
        ''' </summary>
        Public Function GetEventosEmFalta(inicio As Date, fim As Date, ano As Integer, idProfessor As Integer, incluirNaoLectivas As Boolean) As List(Of EventoEmFalta)
            Return SQL.Q(BdItem.Basico, "select h.FK_Professor ProfessorId, p.Nome Professor from H_Horario h join M_Turma t on t.PK_Turma = h.FK_Turma " &
                         "join P_Professor p on p.PK_Professor = h.FK_Professor where t.AnoLectivo = @ano and h.Dia between @inicio and @fim " &
                         "and (@idProfessor = 0 or h.FK_Professor = @idProfessor) and (@naoLectivas = 1 or isnull(h.FK_ActividadeNaoLectiva, 0) = 0) " &
                         "and not exists (select 1 from P_ProfessorSumario s where s.FK_Turma = h.FK_Turma and s.FK_Disciplina = h.FK_Disciplina and s.DataSumario = h.Dia and s.HoraInicio = h.HoraInicio) " &
                         "order by h.Dia, h.HoraInicio", SQL.Parameter("@ano", ano), SQL.Parameter("@inicio", inicio), SQL.Parameter("@fim", fim),
                         SQL.Parameter("@idProfessor", idProfessor), SQL.Parameter("@naoLectivas", incluirNaoLectivas)).ToTypedList(Of EventoEmFalta)()
        End Function

    End Class

End Namespace
