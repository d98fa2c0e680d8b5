' Finds, lists and removes timetable rows in H_Horario whose class key matches no class, and
' detaches or reassigns a class's rows. ListarHorarioOrfaos compares each row's class key against
' ListarPKsTurma and yields a map from row key to class key. ListarSeHaCasos,
' ListarNomesHorariosOrfaos and ApagarCasos build on that map, and deletion goes through
' ApagarHorarios, which logs the rows before removing them. GravarHorarioDaTurmaComoOrfao moves a
' class's rows to a fresh negative key, and ListarHorarioDaTurma reads such rows back with
' subject, room and teacher names, merged per slot. The first-cycle listings split marked classes
' by whether any timetable row points at them.
Imports GalmelioMais.Core.Extensions
Imports GalmelioMais.Core.Extensions.Data
Imports GalmelioMais.Core
Imports GalmelioMais.Core.Shared

Imports GalmelioDal.SubSonicHelper
Imports GalmelioDal

Imports GalmelioServices.GLOBAL_

Namespace Regular.Aux

Public Class HorariosRelacionadosComTurmasInexistentes

    ''' <summary>
    ''' Returns one entry per orphaned class key, counting only timetable rows with a positive PK.
    ''' Each class is labelled once, with the number of classes labelled before it, starting at "Horário 0".
    ''' </summary>
    Public Function ListarNomesHorariosOrfaos() As Dictionary(Of Integer, String)

        Dim result As New Dictionary(Of Integer, String)

        For Each keyAndValue As KeyValuePair(Of Integer, Integer) In ListarHorarioOrfaos().Where(Function(x) x.Key > 0)
            If Not result.ContainsKey(keyAndValue.Value) Then result(keyAndValue.Value) = "Horário " + CStr(result.Count)
        Next


        Return result

    End Function


    ''' <summary>
    ''' Merges rows that share day, start, end, subject, shift, option group and subject type into
    ''' the first row seen. Every row, that first one included, adds its row key and teacher to that
    ''' DTO's Agrupado, so two rows for one slot with teachers 3 and 7 give one DTO holding both.
    ''' </summary>
    Public Function ListarHorarioDaTurma(pkTurma As Integer, dataInicio As Date, dataTermo As Date) As List(Of GalmelioServices.DALDTOs.DTOHorario)

        Dim grupos As New Dictionary(Of String, GalmelioServices.DALDTOs.DTOHorario)

        For Each dto As GalmelioServices.DALDTOs.DTOHorario In ListarHorarioDaTurmaInexistente(pkTurma, dataInicio, dataTermo)

            Dim key As String
            ' The parts are joined with no separator, and the date is zero-padded day-month-year,
            ' so the same hours on different days never share a key.
            key = dto.Dia.To_ddmmyyyy_ZeroPadded & dto.HoraInicio & dto.HoraTermo & dto.FK_Disciplina & dto.NumeroTurno & dto.FK_GrupoOpcaoDisciplinar & dto.FK_TipoDisciplina

            If Not grupos.ContainsKey(key) Then
                grupos(key) = dto
            End If

            grupos(key).Agrupado.Add(New GalmelioServices.DALDTOs.DTOHorarioAgrupado(dto.PK_Horario, dto.FK_Professor, 0, dto.Professor, 0))

        Next

        Return grupos.Values.ToList

    End Function


    ''' <summary>
    ''' Reads one class's rows between the two dates that have no non-teaching activity. It then
    ''' resolves subject, teacher, activity and class names through lookups filled once from the
    ''' distinct keys, not per row. A class key of 0 returns an empty list without querying.
    ''' </summary>
    Private Function ListarHorarioDaTurmaInexistente(pkTurma As Integer, dataInicio As Date, dataTermo As Date) As List(Of GalmelioServices.DALDTOs.DTOHorario)

        Dim result As New List(Of GalmelioServices.DALDTOs.DTOHorario)

        If pkTurma = 0 Then
            Return result
        End If

        Dim u As New UtilService
        Dim tService As New GalmelioServices.EnsinoBasico.TurmaService

        Dim tableHorario As DataTable = SQL.Q(
            ConnString.SubsonicProviderHelpers.Ident,
            DALIDENT.DB.Select(
                DALIDENT.Horario.Columns.Pk_Horario & " Pk_Horario",
                DALIDENT.Horario.Columns.Dia & " Dia",
                DALIDENT.Horario.Columns.HoraInicio & " HoraInicio",
                DALIDENT.Horario.Columns.HoraTermo & " HoraTermo",
                DALIDENT.Horario.Columns.NumeroTurno & " NumeroTurno",
                DALIDENT.Horario.Columns.GrupoApoio & " GrupoApoio",
                DALIDENT.Horario.Columns.Fk_Professor & " Fk_Professor",
                DALIDENT.Horario.Columns.Fk_Turma & " Fk_Turma",
                DALIDENT.Horario.Columns.Fk_Disciplina & " Fk_Disciplina",
                DALIDENT.Horario.Columns.Fk_GrupoOpcaoDisciplinar & " Fk_GrupoOpcaoDisciplinar",
                DALIDENT.Horario.Columns.Fk_ActividadeNaoLectiva & " Fk_ActividadeNaoLectiva",
                DALIDENT.Sala.Columns.Pk_Sala & " Pk_Sala",
                DALIDENT.Sala.Columns.Abreviatura & " Sala",
                DALIDENT.Horario.Columns.Fk_TipoDisciplina & " FK_TipoDisciplina",
                DALIDENT.Horario.Columns.Fk_ProfessorActividadeNaoLectiva & " Fk_ProfessorActividadeNaoLectiva"
            ).From(DALIDENT.Horario.Schema) _
            .LeftOuterJoin(DALIDENT.Sala.Pk_SalaColumn, DALIDENT.Horario.Fk_SalaColumn) _
            .BuildSqlStatement &
            " WHERE " & DALIDENT.Horario.Columns.Fk_Turma & " = @pkTurma " &
            " AND " & u.SQLIsBetweenParam(DALIDENT.Horario.Columns.Dia, "dataInicio", "dataTermo") &
            " AND " & DALIDENT.Horario.Columns.Fk_ActividadeNaoLectiva & " = 0",
            SQL.Parameter("pkTurma", pkTurma), SQL.Parameter("dataInicio", dataInicio.Date), SQL.Parameter("dataTermo", dataTermo.Date))

        ' With no rows the IN list of the subject query below would be empty, which is no valid SQL.
        If tableHorario.Rows.Count = 0 Then
            Return result
        End If

        ' Only subjects referenced by the rows are loaded, and each row then finds its own with a
        ' DataTable.Select filter.
        Dim tableDisciplinas As DataTable = DALENSINOBASICO.DB.Select(
            "DISTINCT " & DALENSINOBASICO.Disciplina.Columns.Pk_Disciplina & " Pk_Disciplina",
            DALENSINOBASICO.Disciplina.Columns.Sigla & " Sigla",
            DALENSINOBASICO.Disciplina.Columns.NomeExtenso & " Disciplina"
         ) _
        .From(DALENSINOBASICO.Disciplina.Schema) _
        .Where(DALENSINOBASICO.Disciplina.Columns.Pk_Disciplina).In(tableHorario.Distinct("Fk_Disciplina")) _
        .ExecuteDataSet.Tables(0)

        Dim hashIdentProfs = GalmelioServices.EnsinoBasico.UtilService.DaIdentProfs(tableHorario.Distinct("Fk_Professor"))
        Dim hashAFP = GalmelioServices.EnsinoBasico.UtilService.HashActividadesNaoLectiva(tableHorario.Distinct("Fk_ActividadeNaoLectiva"))

        ' The class object and its label are read once outside the loop, since every row shares
        ' pkTurma.
        Dim objTurma As New DALENSINOBASICO.Turma(pkTurma)

        Dim nomeAnoTurma As String = tService.DaNomeAnoTurma(pkTurma)

        ' Missing values fall back to defaults: today for Dia, the current short time for the
        ' hours, 0 for keys and "n/a" for the room.
        For Each row As DataRow In tableHorario.Rows
            Dim dia As Date = row.Try("Dia", Now.Date)
            Dim horaInicio As String = row.Try("HoraInicio", Now.ToShortTimeString)
            Dim horaTermo As String = row.Try("HoraTermo", Now.ToShortTimeString)
            Dim numeroTurno As Integer = row.Try("NumeroTurno", 0)
            Dim fkProfessor As Integer = row.Try("Fk_Professor", 0)
            Dim fkTurma As Integer = row.Try("Fk_Turma", 0)
            Dim fkDisciplina As Integer = row.Try("Fk_Disciplina", 0)
            Dim fkGrupoOpcaoDisciplinar As Integer = row.Try("Fk_GrupoOpcaoDisciplinar", 0)
            Dim fkActividadeNaoLectiva As Integer = row.Try("Fk_ActividadeNaoLectiva", 0)
            Dim sala As String = row.Try("Sala", "n/a")
            Dim FK_TipoDisciplina As Integer = row.Try("FK_TipoDisciplina", 0)

            Dim fk_ProfessorActividadeNaoLectiva As Integer = row.Try("Fk_ProfessorActividadeNaoLectiva", 0)

            ' hashAFP is indexed by the activity key, which the query fixes at 0 for every row.
            Dim actividadeNaoLectiva As DALENSINOBASICO.ActividadesNaoLectiva = hashAFP(fkActividadeNaoLectiva)

            ' disciplina
            Dim fk_criteriosArray() As String = {"Pk_Disciplina = " & CStr(fkDisciplina)}
            Dim fk_criteriosString As String = String.Join(" AND ", fk_criteriosArray)
            Dim filaHorario As DataRow() = tableDisciplinas.Select(fk_criteriosString)
            Dim disciplinaSigla As String = "n/a"
            Dim disciplinaNomeExtenso As String = "n/a"

            ' Turma
            Dim turmaDesignacao As String = "n/a"
            Dim turmaNomeAnoTurma As String = "n/a"

            ' Negative class keys, such as those set by GravarHorarioDaTurmaComoOrfao, keep "n/a"
            ' for designation and name.
            If pkTurma > 0 Then
                turmaDesignacao = objTurma.Designacao
                turmaNomeAnoTurma = nomeAnoTurma
            End If

            ' A subject key absent from tableDisciplinas leaves the sigla and full name at "n/a".
            If filaHorario.Length > 0 Then
                disciplinaSigla = filaHorario(0).Try("Sigla", "n/a")
                disciplinaNomeExtenso = filaHorario(0).Try("Disciplina", "")
            End If

            result.Add(
                New GalmelioServices.DALDTOs.DTOHorario(
                row.Try("Pk_Horario", 0),
                dia,
                horaInicio,
                horaTermo,
                numeroTurno,
                "",
                fkProfessor,
                fkTurma,
                fkDisciplina,
                fkGrupoOpcaoDisciplinar,
                fkActividadeNaoLectiva,
                row.Try("Pk_Sala", 0),
                disciplinaSigla,
                sala,
                0,
                0,
                hashIdentProfs(fkProfessor).Nome,
                actividadeNaoLectiva.Actividade,
                disciplinaNomeExtenso,
                FK_TipoDisciplina,
                turmaNomeAnoTurma,
                turmaDesignacao,
                fk_ProfessorActividadeNaoLectiva)
                )
        Next

        tableDisciplinas.Dispose()
        tableHorario.Dispose()

        Return result

    End Function

    ''' <summary>
    ''' True when ListarHorarioOrfaos, with its creation-date filter, finds at least one row.
    ''' </summary>
    Public Function ListarSeHaCasos() As Boolean

        Return ListarHorarioOrfaos().Count > 0

    End Function
    ''' <summary>
    ''' Maps each orphaned row key to its class key, checking rows created on or after a fixed
    ''' cutoff. A row is orphaned when its class key is outside the list from ListarPKsTurma, so key
    ''' 0 is never reported. NULL keys never match either, since NOT IN yields unknown for them.
    ''' </summary>
    Public Function ListarHorarioOrfaos() As IDictionary(Of Integer, Integer)

        Dim u As New UtilService

        Using table As DataTable = SQL.Q(
            BdItem.DB9,
            DALIDENT.DB.Select(
               DALIDENT.Horario.Columns.Pk_Horario & " PK",
               DALIDENT.Horario.Columns.Fk_Turma & " FK_Turma").From(DALIDENT.Horario.Schema).BuildSqlStatement & " WHERE " &
               DALIDENT.Horario.Columns.Fk_Turma & " NOT IN " & UtilService.BuildIN(ListarPKsTurma(), "") & " AND " &
               u.SQLDateGreaterOrEqual(DALIDENT.Horario.Columns.CreatedOn, New Date(2013, 8, 1)), SQL.EmptyParam
         )

            ' ToDictionary keys on PK, so each row key appears once, and the table is disposed
            ' once the map is built.
            Return table.ToDictionary(Of Integer, Integer)("PK", "FK_Turma")
        End Using

    End Function


    ''' <summary>
    ''' Applies the same orphan test as the overload above, but bounded by the Dia column between
    ''' the two dates instead of by creation date.
    ''' </summary>
    Public Function ListarHorarioOrfaos(inicio As Date, termo As Date) As IDictionary(Of Integer, Integer)

        Dim u As New UtilService

        Using table As DataTable = SQL.Q(
                BdItem.DB9,
                DALIDENT.DB.Select(
                   DALIDENT.Horario.Columns.Pk_Horario & " PK",
                   DALIDENT.Horario.Columns.Fk_Turma & " FK_Turma").From(DALIDENT.Horario.Schema).BuildSqlStatement & " WHERE " &
                   DALIDENT.Horario.Columns.Fk_Turma & " NOT IN " & UtilService.BuildIN(ListarPKsTurma(), "") & " AND " &
                   u.SQLIsBetweenParam(DALIDENT.Horario.Columns.Dia, "inicio", "termo"),
                SQL.Parameter("inicio", inicio.Date), SQL.Parameter("termo", termo.Date)
             )

            Return table.ToDictionary(Of Integer, Integer)("PK", "FK_Turma")
        End Using

    End Function

    ' Retorna todas as turmas do Sistema
    Private Function ListarPKsTurma() As IEnumerable(Of Integer)

        ' Adding 0 keeps unassigned rows out of the orphan list and keeps the NOT IN list
        ' non-empty even when no class exists.
        Using table As DataTable = DALENSINOBASICO.DB.Select(
                DALENSINOBASICO.Turma.Columns.Pk_Turma & " PK"
           ).From(DALENSINOBASICO.Turma.Schema).ExecuteDataSet.Tables(0)

            Dim result As List(Of Integer) = table.Distinct("PK")
            result.Add(0)

            Return result

        End Using

    End Function

    ''' <summary>
    ''' Deletes every orphan found by the creation-date test, while the dated overload below limits
    ''' deletion to rows whose Dia falls in the range.
    ''' </summary>
    Public Sub ApagarCasos(user As String, ip As String)

        Dim ds = ListarHorarioOrfaos()
        ApagarHorarios(user, ip, ds.Keys)

    End Sub

    Public Sub ApagarCasos(user As String, ip As String, inicio As Date, termo As Date)

        Dim ds = ListarHorarioOrfaos(inicio, termo)
        ApagarHorarios(user, ip, ds.Keys)

    End Sub
    Private Sub ApagarHorarios(user As String, ip As String, pks As IEnumerable(Of Integer))

        ' An empty key set stops here, before either IN query below is built.
        If pks.Count = 0 Then Exit Sub

        Using tableHorario As DataTable = DALIDENT.DB.Select() _
           .From(DALIDENT.Horario.Schema) _
           .Where(DALIDENT.Horario.Columns.Pk_Horario).In(pks) _
           .ExecuteDataSet.Tables(0)

            Dim log As New GalmelioServices.EnsinoBasico.LogService(user, ip)
            ' The full rows are read and logged before the delete runs, because afterwards nothing
            ' would remain to record.
            log.SetLog("3F3F9278-3355-4370-98E9-D579660803CF", tableHorario)

        End Using

        DALIDENT.DB.Delete() _
           .From(DALIDENT.Horario.Schema) _
           .Where(DALIDENT.Horario.Columns.Pk_Horario).In(pks) _
           .Execute()

    End Sub

    Public Sub GravarHorarioDaTurmaComoOrfao(pkTurma As Integer)

        ' The new key is one below the smallest class key in H_Horario and at most -1. A minimum
        ' of 5 is clamped to 0 and gives -1, and a minimum of -3 gives -4, so the moved rows never
        ' share a key with earlier groups.
        Using result As DataTable = DALIDENT.DB.Select(New SubSonic.Aggregate(DALIDENT.Horario.Columns.Fk_Turma, SubSonic.AggregateFunction.Min)) _
            .From(DALIDENT.Horario.Schema).ExecuteDataSet().Tables(0)

            Dim minValue = result.FirstCell(Of Integer)(0)
            If minValue > 0 Then minValue = 0

            minValue -= 1

            GravarHorariosDumaTurmaParaOutra(pkTurma, minValue)

        End Using

    End Sub

    ''' <summary>
    ''' Rewrites every row of pkTurmaNoHorario to pkTurma in one update and clears modifiedby, with
    ''' both keys concatenated into the SQL text.
    ''' </summary>
    Public Sub GravarHorariosDumaTurmaParaOutra(pkTurmaNoHorario As Integer, pkTurma As Integer)

        SQL.X(BdItem.DB9,
              "update h_horario set fk_turma = " & pkTurma & ", modifiedby='', modifiedon=getdate()" &
              "where fk_turma = " & pkTurmaNoHorario,
              SQL.EmptyParam
        )

    End Sub


    ''' <summary>
    ''' Returns classes of the given school year with year keys 5 to 8 whose CreatedBy carries the
    ''' marker shown. Their distinct keys are passed with the school to Get_ListaTurmas.
    ''' </summary>
    Public Function ListarTurmasPriCiclo(anoLectivo As Integer, pkEscola As Integer) As List(Of GalmelioServices.DALDTOs.DTOTurmas)


        Dim turmaService As New GalmelioServices.EnsinoBasico.TurmaService

        Using table As DataTable = DALENSINOBASICO.DB.Select(
        DALENSINOBASICO.Turma.Columns.Pk_Turma & " Pk_Turma").From(DALENSINOBASICO.Turma.Schema).
        Where(DALENSINOBASICO.Turma.Columns.AnoLectivo).IsEqualTo(anoLectivo).
        And(DALENSINOBASICO.Turma.Columns.Fk_Ano).In(5, 6, 7, 8).
        And(DALENSINOBASICO.Turma.Columns.CreatedBy).IsEqualTo("MoverTurmasPriCiclo2013ParaNovoDecretoLei").
        OrderAsc(DALENSINOBASICO.Turma.Columns.Fk_Ano).
        OrderAsc(DALENSINOBASICO.Turma.Columns.Designacao).
        ExecuteDataSet().Tables(0)

            Return turmaService.Get_ListaTurmas(table.Distinct("Pk_Turma"), pkEscola)

        End Using


    End Function

    ''' <summary>
    ''' Each candidate costs one lookup in ListarSeTurmaTemHorario, and the Sem variant below keeps
    ''' the complement.
    ''' </summary>
    Public Function ListarTurmasPriCicloComHorario(anoLectivo As Integer, pkEscola As Integer) As List(Of GalmelioServices.DALDTOs.DTOTurmas)

        Dim result = ListarTurmasPriCiclo(anoLectivo, pkEscola)
        result.RemoveAll(Function(x) ListarSeTurmaTemHorario(x.PK_Turma) = False)

        Return result

    End Function

    Public Function ListarTurmasPriCicloSemHorario(anoLectivo As Integer, pkEscola As Integer) As List(Of GalmelioServices.DALDTOs.DTOTurmas)

        Dim result = ListarTurmasPriCiclo(anoLectivo, pkEscola)
        result.RemoveAll(Function(x) ListarSeTurmaTemHorario(x.PK_Turma))

        Return result

    End Function

    ''' <summary>
    ''' Loads a Horario by class key, and IsNew False means a row with that key exists.
    ''' </summary>
    Private Function ListarSeTurmaTemHorario(pkTurma As Integer) As Boolean
        Dim horario As New DALIDENT.Horario(DALIDENT.Horario.Columns.Fk_Turma, pkTurma)
        Return horario.IsNew = False
    End Function


    ''' <summary>
    ''' Negates every teacher key of the class, e.g. 42 becomes -42, keeping the row. A second call
    ''' restores the original keys. modifiedby is built from user and ip through BuildBySubSonic.
    ''' </summary>
    Public Sub GravarRemocaoDoDocenteDoHorario(pkTurma As Integer, user As String, ip As String)

        SQL.X(BdItem.DB9,
              "update h_horario set fk_professor = -fk_professor, modifiedon = getdate(), modifiedby = @modifiedBy " & "where fk_turma = {0}".FormatWith(pkTurma),
              SQL.Parameter("modifiedBy", GalmelioServices.EnsinoBasico.UtilService.BuildBySubSonic(user, ip, 50))
        )

    End Sub

End Class


End Namespace
