' Repairs the schedule events of one academic year. Events tied to a class whose discipline,
' option group, shift and teacher match no teacher assignment in the curriculum offer are listed,
' copied once for each teacher actually assigned to that offer, and then deleted.
' ListarHorariosInvalidos builds the list and backs it up into H_Horario_TMP, and
' ListarSeTurmaTemDisciplinaETurno decides whether a listed event can be replaced.
' GravarProfessoresCorrectoNoEvento makes the copies with help from
' ListarIDsProfessoresDaDisciplina and ListarSeProfJaTemEvento, and EliminarEventos removes every
' listed event. Run drives this order and reports failure through Erro.
Imports GalmelioMais.Core
Imports GalmelioMais.Core.Extensions
Imports GalmelioMais.Core.Extensions.Data
Imports GalmelioServices
Imports GalmelioDal


Public Class CorrigirRegistosDosHorarios


    ''' <summary>
    ''' This fixed GUID text is saved as the author of every event copy made by
    ''' GravarProfessoresCorrectoNoEvento.
    ''' </summary>
    Public ReadOnly Property TaskID As String
        Get
            Return "525F2DEB-4586-46F5-A13B-14DF11179EDF"
        End Get
    End Property

    ''' <summary>
    ''' Set to an empty string at the start of each Run, and to the exception text when Run fails.
    ''' </summary>
    Private _Erro As String

    Public ReadOnly Property Erro As String
        Get
            Return _Erro
        End Get
    End Property


    ''' <summary>
    ''' The year window runs from 1 September of anoLectivo to 31 August of the next year as
    ''' yyyyMMdd strings, so 2020 gives '20200901' to '20210831'. In the query, {0} is an optional
    ''' INTO clause and {1} is the Ident database name. An event counts as invalid when it has a
    ''' class, has no non-teaching activity, and has no join path from its class through the offer,
    ''' the matrix (same discipline and option group), the shift number and the teacher.
    ''' </summary>
    Private Function ListarHorariosInvalidos(ByVal anoLectivo As Integer) As DataTable

        'filtrar as datas p o ano lectivo
        Dim strDiaInicial As String = "{0}0901".FormatWith(anoLectivo)
        Dim strDiaFinal As String = "{0}0831".FormatWith(anoLectivo + 1)


        'montar SQL GRANDE
        'Select dos eventos com data do ano lectivo, onde a turma não tem a disciplina, turno e NOE
        'Segurança: onde a turma-disciplina-turno-noe não tem professor, que está no horário.

        Dim strSQL As String = "select * {0} from {1}.dbo.H_Horario h where h.Dia between '" & strDiaInicial & "' and '" & strDiaFinal & "' and PK_Horario not in ( " &
     "select distinct h.PK_Horario from {1}.dbo.H_Horario h " &
     "join m_turma on h.fk_turma=PK_Turma " &
     "join M_OfertaCurricular oc on PK_Turma=oc.FK_Turma " &
     "join C_MatrizCurricular mc on FK_MatrizCurricular=PK_MatrizCurricular and h.FK_Disciplina=mc.FK_Disciplina and h.FK_GrupoOpcaoDisciplinar = mc.FK_GrupoOpcaoDisciplinar " &
     "join M_OfertaTurno on PK_OfertaCurricular=FK_OfertaCurricular and Numero = h.NumeroTurno " &
     "join M_OfertaProfessor op on PK_OfertaTurno=FK_OfertaTurno and h.FK_Professor=op.FK_Professor " &
     "WHERE AnoLectivo = " & anoLectivo & " and h.Dia between '" & strDiaInicial & "' and '" & strDiaFinal & "') " &
     "and isnull(h.FK_Turma, 0) > 0 " &
     "and isnull(FK_ActividadeNaoLectiva, 0) = 0"

        ' Index creation errors, such as an index already existing from an earlier run, are
        ' swallowed so they never stop the task.
        Try
            SQL.X([Shared].BdItem.Basico, "CREATE NONCLUSTERED INDEX Idx_M_OfertaCurricular_PK_OfertaCurricular_FK_MatrizCurricular ON M_OfertaCurricular (FK_Turma) INCLUDE (PK_OfertaCurricular, FK_MatrizCurricular)")
            SQL.X([Shared].BdItem.Basico, "CREATE NONCLUSTERED INDEX Idx_M_OfertaTurno_PK_OfertaTurno ON M_OfertaTurno (FK_OfertaCurricular, Numero) INCLUDE (PK_OfertaTurno)")
            SQL.X([Shared].BdItem.Ident, "CREATE NONCLUSTERED INDEX Idx_H_Horario_PK_Horario_NumeroTurno_FK_Professor_FK_Disciplina_FK_GrupoOpcaoDisciplinar ON H_Horario (FK_Turma, Dia) INCLUDE (PK_Horario, NumeroTurno, FK_Professor, FK_Disciplina, FK_GrupoOpcaoDisciplinar)")
            SQL.X([Shared].BdItem.Ident, "CREATE NONCLUSTERED INDEX Idx_H_Horario_PK_Horario_NumeroTurno_FK_Professor_FK_Turma_FK_Disciplina_FK_GrupoOpcaoDisciplinar ON H_Horario (Dia) INCLUDE (PK_Horario, NumeroTurno, FK_Professor, FK_Turma, FK_Disciplina, FK_GrupoOpcaoDisciplinar)")
        Catch
        End Try

        Try
            ' SELECT INTO copies the invalid rows into a backup table in Basico before anything is
            ' deleted. It fails once that table exists, and the error is swallowed, so only the
            ' first run's rows are kept there.
            SQL.X([Shared].BdItem.Basico, strSQL.FormatWith("INTO dbo.H_Horario_TMP", SQL.GetBdName([Shared].BdItem.Ident)), 2000)
        Catch
        End Try



        ' This is the same query with an empty {0}, so it returns the rows instead of copying
        ' them. The rows are logged under a fixed GUID before being handed back to Run.
        Using dt As DataTable = SQL.Q([Shared].BdItem.Basico, strSQL.FormatWith("", SQL.GetBdName([Shared].BdItem.Ident)), Nothing, 2000)
            Dim l As New EnsinoBasico.LogService("", "")
            l.SetLog("1193DE46-A8C6-4905-9C12-5D79760B2064", dt)

            Return dt
        End Using




    End Function

    ''' <summary>
    ''' Returns True when the class, in that year, still has an offer of the discipline and option
    ''' group with a shift of that number, whatever the teacher. Run skips any event for which this
    ''' is False.
    ''' </summary>
    Private Function ListarSeTurmaTemDisciplinaETurno(ByVal pkTurma As Integer, ByVal pkDisciplina As Integer, ByVal turno As Integer, ByVal pkGrupoOpcaoDisciplinar As Integer, ByVal anoLectivo As Integer) As Boolean


        Using dt As DataTable = DALENSINOBASICO.DB.Select(DALENSINOBASICO.OfertaCurricular.Columns.Fk_Turma).From(DALENSINOBASICO.MatrizCurricular.Schema).
            InnerJoin(DALENSINOBASICO.OfertaCurricular.Fk_MatrizCurricularColumn, DALENSINOBASICO.MatrizCurricular.Pk_MatrizCurricularColumn).
            InnerJoin(DALENSINOBASICO.OfertaTurno.Fk_OfertaCurricularColumn, DALENSINOBASICO.OfertaCurricular.Pk_OfertaCurricularColumn).
            InnerJoin(DALENSINOBASICO.Turma.Pk_TurmaColumn, DALENSINOBASICO.OfertaCurricular.Fk_TurmaColumn).
            Where(DALENSINOBASICO.Turma.Columns.Pk_Turma).IsEqualTo(pkTurma).
            And(DALENSINOBASICO.MatrizCurricular.Columns.Fk_Disciplina).IsEqualTo(pkDisciplina).
            And(DALENSINOBASICO.OfertaTurno.Columns.Numero).IsEqualTo(turno).
            And(DALENSINOBASICO.MatrizCurricular.Columns.Fk_GrupoOpcaoDisciplinar).IsEqualTo(pkGrupoOpcaoDisciplinar).
            And(DALENSINOBASICO.Turma.Columns.AnoLectivo).IsEqualTo(anoLectivo).ExecuteDataSet().Tables(0)


            Return dt.Rows.Count > 0
        End Using

    End Function

    ''' <summary>
    ''' Deletes through the Ident DAL with one DELETE ... IN for each list that GetSplittedList
    ''' yields with size 2000, so no single statement carries the whole ID set.
    ''' </summary>
    Private Sub EliminarEventos(ByVal pkHorario As IEnumerable(Of Integer))
        Dim util As New GLOBAL_.UtilService()
        For Each l As List(Of Integer) In util.GetSplittedList(Of Integer)(pkHorario, 2000)
            DALIDENT.DB.Delete().From(DALIDENT.Horario.Schema).Where(DALIDENT.Horario.Columns.Pk_Horario).In(l).Execute()
        Next
    End Sub

    ''' <summary>
    ''' Loads the source event, then, for each teacher assigned to its class, discipline, shift and
    ''' option group, saves a new Horario with every field copied from the source and only
    ''' Fk_Professor replaced. The source itself is left untouched here and is deleted later by Run.
    ''' </summary>
    Private Sub GravarProfessoresCorrectoNoEvento(ByVal eventoFonteID As Integer, anoLectivo As Integer)
        Dim eventoFonte As New DALIDENT.Horario(eventoFonteID)

        Dim util As New GLOBAL_.UtilService()

        For Each profID As Integer In ListarIDsProfessoresDaDisciplina(eventoFonte.Fk_Turma, eventoFonte.Fk_Disciplina, eventoFonte.NumeroTurno, eventoFonte.Fk_GrupoOpcaoDisciplinar, anoLectivo)
            ' Skips a teacher who already has an event with the same day, times, class,
            ' discipline, shift, option group and discipline type, so a rerun does not duplicate
            ' the copies.
            If ListarSeProfJaTemEvento(eventoFonte.Fk_Turma, eventoFonte.Fk_Disciplina, eventoFonte.NumeroTurno, eventoFonte.Fk_GrupoOpcaoDisciplinar, eventoFonte.Fk_TipoDisciplina, profID, eventoFonte.Dia, eventoFonte.HoraInicio, eventoFonte.HoraTermo) Then
                Continue For
            End If

            Dim reg As New DALIDENT.Horario
            util.CopySubSonicTablesData(Of DALIDENT.Horario, DALIDENT.Horario)(eventoFonte, reg)
            reg.Fk_Professor = profID
            reg.Save(Me.TaskID)
        Next

    End Sub

    ''' <summary>
    ''' Uses the same joins as ListarSeTurmaTemDisciplinaETurno plus OfertaProfessor. The column is
    ''' aliased FK so that DataTables.Distinct can pick it by name, giving each teacher once.
    ''' </summary>
    Private Function ListarIDsProfessoresDaDisciplina(ByVal pkTurma As Integer, ByVal pkDisciplina As Integer, ByVal turno As Integer, ByVal pkGrupoOpcaoDisciplinar As Integer, ByVal anoLectivo As Integer) As IEnumerable(Of Integer)

        Using dt As DataTable = DALENSINOBASICO.DB.Select(DALENSINOBASICO.OfertaProfessor.Columns.Fk_Professor & " FK").From(DALENSINOBASICO.MatrizCurricular.Schema).
            InnerJoin(DALENSINOBASICO.OfertaCurricular.Fk_MatrizCurricularColumn, DALENSINOBASICO.MatrizCurricular.Pk_MatrizCurricularColumn).
            InnerJoin(DALENSINOBASICO.OfertaTurno.Fk_OfertaCurricularColumn, DALENSINOBASICO.OfertaCurricular.Pk_OfertaCurricularColumn).
            InnerJoin(DALENSINOBASICO.OfertaProfessor.Fk_OfertaTurnoColumn, DALENSINOBASICO.OfertaTurno.Pk_OfertaTurnoColumn).
            InnerJoin(DALENSINOBASICO.Turma.Pk_TurmaColumn, DALENSINOBASICO.OfertaCurricular.Fk_TurmaColumn).
            Where(DALENSINOBASICO.Turma.Columns.Pk_Turma).IsEqualTo(pkTurma).
            And(DALENSINOBASICO.MatrizCurricular.Columns.Fk_Disciplina).IsEqualTo(pkDisciplina).
            And(DALENSINOBASICO.OfertaTurno.Columns.Numero).IsEqualTo(turno).
            And(DALENSINOBASICO.MatrizCurricular.Columns.Fk_GrupoOpcaoDisciplinar).IsEqualTo(pkGrupoOpcaoDisciplinar).
            And(DALENSINOBASICO.Turma.Columns.AnoLectivo).IsEqualTo(anoLectivo).ExecuteDataSet().Tables(0)


            Return DataTables.Distinct(dt, "FK")
        End Using

    End Function


    ''' <summary>
    ''' Builds the WHERE clause as text. The hour strings are escaped with EscapeToSql, the day is
    ''' compared through SQLDateEqual, and a NULL discipline type counts as 0, so an event with no
    ''' type matches pkTipoDisciplina 0.
    ''' </summary>
    Private Function ListarSeProfJaTemEvento(ByVal pkTurma As Integer, ByVal pkDisciplina As Integer, ByVal turno As Integer,
                                            ByVal pkGrupo As Integer, pkTipoDisciplina As Integer,
                                            ByVal pkProf As Integer, ByVal dia As Date, ByVal horainicio As String, ByVal horatermo As String) As Boolean
        Dim util As New GLOBAL_.UtilService()
        Using dt As DataTable = SQL.Q([Shared].BdItem.Ident, DALIDENT.DB.Select.From(DALIDENT.Horario.Schema).BuildSqlStatement() & " WHERE " &
              util.SQLDateEqual(DALIDENT.Horario.Columns.Dia, dia) & " AND " &
                            DALIDENT.Horario.Columns.HoraInicio & " = '" & horainicio.EscapeToSql & "' AND " & DALIDENT.Horario.Columns.HoraTermo & " = '" & horatermo.EscapeToSql & "' AND " &
                            DALIDENT.Horario.Columns.Fk_Turma & " = " & pkTurma & " AND " & DALIDENT.Horario.Columns.Fk_Disciplina & " = " & pkDisciplina & " AND " &
                                DALIDENT.Horario.Columns.NumeroTurno & " = " & turno & " AND " & DALIDENT.Horario.Columns.Fk_GrupoOpcaoDisciplinar & " = " & pkGrupo & " AND " & DALIDENT.Horario.Columns.Fk_Professor & " = " & pkProf & " AND ISNULL(" & DALIDENT.Horario.Columns.Fk_TipoDisciplina & ", 0) = " & pkTipoDisciplina)
            Return dt.Rows.Count > 0
        End Using
    End Function

    Public Function Run(ByVal anoLectivo As Integer) As Boolean
        _Erro = ""
        Try

            ' Order matters here: copies are made for every listed event first, and only then are
            ' all listed events deleted. That includes events skipped because the class no longer
            ' has the discipline and shift, which are removed with no replacement.
            Using dt As DataTable = ListarHorariosInvalidos(anoLectivo)

                For Each dr As DataRow In dt.Rows
                    Dim disciplina As Integer
                    Dim turno As Integer
                    Dim turma As Integer
                    Dim pkGrupoOpcaoDisciplinar As Integer
                    Dim eventFonteID As Integer

                    ' Each value is read through DataRows.Try with 0 as the fallback passed in.
                    eventFonteID = DataRows.Try(dr, DALIDENT.Horario.Columns.Pk_Horario, 0)
                    disciplina = DataRows.Try(dr, DALIDENT.Horario.Columns.Fk_Disciplina, 0)
                    turno = DataRows.Try(dr, DALIDENT.Horario.Columns.NumeroTurno, 0)
                    turma = DataRows.Try(dr, DALIDENT.Horario.Columns.Fk_Turma, 0)
                    pkGrupoOpcaoDisciplinar = DataRows.Try(dr, DALIDENT.Horario.Columns.Fk_GrupoOpcaoDisciplinar, 0)

                    ' o evento actual é invalido pq o professor que está aqui está errado.

                    If Not ListarSeTurmaTemDisciplinaETurno(turma, disciplina, turno, pkGrupoOpcaoDisciplinar, anoLectivo) Then Continue For

                    'criar novos pela turma disciplina turno, um novo registo para cada professor.
                    GravarProfessoresCorrectoNoEvento(eventFonteID, anoLectivo)
                Next

                'eliminar horários eliminados
                EliminarEventos(DataTables.Distinct(dt, DALIDENT.Horario.Columns.Pk_Horario))

            End Using

        Catch ex As Exception
            ' No transaction wraps the loop or the deletion, so copies already saved and rows
            ' already deleted stay in place when a later step throws.
            _Erro = ex.ToString
            Return False
        End Try

        Return True


    End Function


End Class
