' Finds active teacher assignments in a year that have no matching lesson event in the schedule.
' For each such teacher, it asks HorariosService to replicate the class's events, passing on user
' and ip.
Imports GalmelioMais.Core
Imports GalmelioMais.Core.Extensions
Imports GalmelioMais.Core.Extensions.Data
Imports GalmelioServices


Public Class CriaEventosNoHorarioParaOsProfessoresQueNaoLeccionam

    Public Sub Run(ByVal anoLectivo As Integer, ByVal user As String, ByVal ip As String)
        ' This Ident database name is inserted as {0} so the subquery can read H_Horario across
        ' databases.
        Dim bd2 As String = SQL.GetBdName([Shared].BdItem.Ident)


        '1 - turma - disciplina - turno - noe - prof
        Dim strSQL As String = "select distinct t.PK_Turma, mc.FK_Disciplina, mc.FK_GrupoOpcaoDisciplinar, ot.Numero, ct.Fk_TipoDisciplina, op.FK_Professor from M_Turma t " &
            "join M_OfertaCurricular oc on t.PK_Turma=oc.FK_Turma " &
            "join M_OfertaTurno ot on oc.PK_OfertaCurricular=ot.FK_OfertaCurricular " &
            "join M_OfertaProfessor op on ot.PK_OfertaTurno=op.FK_OfertaTurno " &
            "join C_MatrizCurricular mc on oc.FK_MatrizCurricular=mc.PK_MatrizCurricular " &
            "left join C_CorrespondenciaTipoDisciplinasSecundario ct on mc.PK_MatrizCurricular=ct.Fk_MatrizCurricular " &
            "where t.AnoLectivo = {1} and op.Activo<>0 and op.FK_Professor not in ( " &
            "Select h.fk_professor from {0}.dbo.H_Horario h where h.FK_Turma = t.PK_Turma and h.FK_ActividadeNaoLectiva=0 and GrupoApoio='' and h.FK_Disciplina=mc.FK_Disciplina and h.FK_GrupoOpcaoDisciplinar=mc.FK_GrupoOpcaoDisciplinar and h.NumeroTurno=ot.Numero and h.FK_TipoDisciplina=isnull(ct.Fk_TipoDisciplina, 0))"

        ' {1} is the year. The subquery matches class, discipline, option group, shift and
        ' discipline type, with a missing type mapped to 0 by the left join and isnull. Only
        ' events with no non-teaching activity and an empty GrupoApoio count as matches.
        Using dt As DataTable = SQL.Q([Shared].BdItem.Basico, strSQL.FormatWith(bd2, anoLectivo))

            Dim s As New EnsinoBasico.HorariosService

            For Each dr As DataRow In dt.Rows
                ' Each row leads to one call, and each column defaults to 0 through DataRows.Try.
                s.GravarReplicaDeEventosNaTurmaParaOProfessor(DataRows.Try(dr, "FK_Professor", 0), DataRows.Try(dr, "FK_Disciplina", 0), DataRows.Try(dr, "FK_GrupoOpcaoDisciplinar", 0), DataRows.Try(dr, "Fk_TipoDisciplina", 0),
                    DataRows.Try(dr, "Numero", 0), anoLectivo, DataRows.Try(dr, "PK_Turma", 0), user, ip)

            Next
        End Using

    End Sub

End Class
