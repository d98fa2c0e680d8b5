' Stand-in for the framework's timetable service: only what the tasks call.
Imports GalmelioMais.Core
Imports GalmelioMais.Core.Shared

Namespace GalmelioServices.EnsinoBasico

    Public Class HorariosService

        ''' <summary>
        ''' Copies the class's lesson events of that subject, option group, subject type and shift in
        ''' the school year (1 September to 31 August) to the teacher, one per day and time, skipping
        ''' the ones he already has.
        ''' </summary>
        Public Sub GravarReplicaDeEventosNaTurmaParaOProfessor(pkProfessor As Integer, pkDisciplina As Integer, pkGrupoOpcaoDisciplinar As Integer, pkTipoDisciplina As Integer,
                                                               turno As Integer, anoLectivo As Integer, pkTurma As Integer, user As String, ip As String)
            SQL.X(BdItem.Ident, "INSERT INTO H_Horario (Dia, HoraInicio, HoraTermo, NumeroTurno, GrupoApoio, FK_Professor, FK_Turma, FK_Disciplina, FK_GrupoOpcaoDisciplinar, FK_ActividadeNaoLectiva, FK_Sala, FK_TipoDisciplina, CreatedOn, CreatedBy) " &
                "SELECT Dia, HoraInicio, HoraTermo, NumeroTurno, GrupoApoio, @professor, FK_Turma, FK_Disciplina, FK_GrupoOpcaoDisciplinar, FK_ActividadeNaoLectiva, MIN(FK_Sala), FK_TipoDisciplina, getdate(), @user FROM H_Horario h " &
                "WHERE FK_Turma = @turma AND FK_Disciplina = @disciplina AND FK_GrupoOpcaoDisciplinar = @grupo AND isnull(FK_TipoDisciplina, 0) = @tipo AND NumeroTurno = @turno " &
                "AND isnull(FK_ActividadeNaoLectiva, 0) = 0 AND Dia >= @inicio AND Dia < @fim AND NOT EXISTS (SELECT 1 FROM H_Horario p WHERE p.FK_Professor = @professor " &
                "AND p.Dia = h.Dia AND p.HoraInicio = h.HoraInicio AND p.HoraTermo = h.HoraTermo AND p.FK_Turma = h.FK_Turma AND p.FK_Disciplina = h.FK_Disciplina " &
                "AND p.FK_GrupoOpcaoDisciplinar = h.FK_GrupoOpcaoDisciplinar AND p.NumeroTurno = h.NumeroTurno) " &
                "GROUP BY Dia, HoraInicio, HoraTermo, NumeroTurno, GrupoApoio, FK_Turma, FK_Disciplina, FK_GrupoOpcaoDisciplinar, FK_ActividadeNaoLectiva, FK_TipoDisciplina",
                SQL.Parameter("@professor", pkProfessor), SQL.Parameter("@user", user), SQL.Parameter("@turma", pkTurma), SQL.Parameter("@disciplina", pkDisciplina),
                SQL.Parameter("@grupo", pkGrupoOpcaoDisciplinar), SQL.Parameter("@tipo", pkTipoDisciplina), SQL.Parameter("@turno", turno),
                SQL.Parameter("@inicio", New Date(anoLectivo, 9, 1)), SQL.Parameter("@fim", New Date(anoLectivo + 1, 9, 1)))
        End Sub

    End Class

End Namespace
