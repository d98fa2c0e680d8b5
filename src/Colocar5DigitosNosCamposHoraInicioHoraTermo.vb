' Rewrites the HoraInicio and HoraTermo columns of seven tables, three in the Ident database and
' four in Basico, wherever either value does not have a trimmed length of five characters. Run
' puts the whole batch behind LogService.CanRunTask and calls PreencheTabela once per table with
' that table's key column and database. It records TaskID with SetLog only after the last table.
' PreencheTabela selects the offending rows, logs them, and writes back both times as returned by
' UtilService.ListarHora. Every query goes through SQL.Q and SQL.X with the Ident or Basico
' BdItem, and SetupDataConnections registers the connection strings for both.
Imports GalmelioServices.GLOBAL_
Imports GalmelioMais.Core
Imports GalmelioMais.Core.Shared
Imports GalmelioMais.Core.Extensions
Imports GalmelioMais.Core.Extensions.Data

Public Class Colocar5DigitosNosCamposHoraInicioHoraTermo
    Implements GalmelioMais.Core.Shared.ITaskGalmelio

    Public ReadOnly Property Application As GalmelioMais.Core.Shared.AppItem Implements GalmelioMais.Core.Shared.ITaskGalmelio.Application
        Get
            Return AppItem.EnsinoBasico
        End Get
    End Property

    Public ReadOnly Property Description As String Implements GalmelioMais.Core.Shared.ITaskGalmelio.Description
        Get
            Return "Colocar os campos 'HoraInicio' e 'HoraTermo' com 5 digitos caso esteja preenchido"
        End Get
    End Property

    ''' <summary>
    ''' Fixed identifier passed both to CanRunTask and to the closing SetLog, so the gate and the
    ''' completion record refer to the same task.
    ''' </summary>
    Public ReadOnly Property TaskID As String
        Get
            Return "CE4B80E9-19B0-402E-908C-B3A4D4D5BBF5"
        End Get
    End Property

    Public Sub Run() Implements GalmelioMais.Core.Shared.ITaskGalmelio.Run
        Dim log As New GalmelioServices.EnsinoBasico.LogService(TaskName, "")

        ' The tables are touched only when CanRunTask allows it for TaskID with the argument 30;
        ' otherwise Run returns without doing anything.
        If log.CanRunTask(TaskID, 30) Then
            ' Each call passes the table's own key column, which PreencheTabela aliases as PK, and
            ' the database that holds the table; the first three tables live in Ident and the last
            ' four in Basico.
            PreencheTabela(GalmelioDal.DALIDENT.AnoLectivoGrelha.Columns.Pk_AnoLectivoGrelha, GalmelioDal.DALIDENT.Tables.AnoLectivoGrelha, GalmelioMais.Core.Shared.BdItem.Ident)
            PreencheTabela(GalmelioDal.DALIDENT.AnoLectivoTempoLectivo.Columns.Pk_AnoLectivoTempoLectivo, GalmelioDal.DALIDENT.Tables.AnoLectivoTempoLectivo, GalmelioMais.Core.Shared.BdItem.Ident)
            PreencheTabela(GalmelioDal.DALIDENT.Horario.Columns.Pk_Horario, GalmelioDal.DALIDENT.Tables.Horario, GalmelioMais.Core.Shared.BdItem.Ident)
            PreencheTabela(GalmelioDal.DALENSINOBASICO.MatriculaFaltum.Columns.Pk_MatriculaFalta, GalmelioDal.DALENSINOBASICO.Tables.MatriculaFaltum, GalmelioMais.Core.Shared.BdItem.Basico)
            PreencheTabela(GalmelioDal.DALENSINOBASICO.ProfessorSumario.Columns.Pk_ProfessorSumario, GalmelioDal.DALENSINOBASICO.Tables.ProfessorSumario, GalmelioMais.Core.Shared.BdItem.Basico)
            PreencheTabela(GalmelioDal.DALENSINOBASICO.SumariosNaoIntegrado.Columns.Pk_SumarioNaoIntegrado, GalmelioDal.DALENSINOBASICO.Tables.SumariosNaoIntegrado, GalmelioMais.Core.Shared.BdItem.Basico)
            PreencheTabela(GalmelioDal.DALENSINOBASICO.TempoLectivoTurma.Columns.Pk_TempoLectivoTurma, GalmelioDal.DALENSINOBASICO.Tables.TempoLectivoTurma, GalmelioMais.Core.Shared.BdItem.Basico)

            ' Reached only if every table finished without an exception, so a failure in any table
            ' leaves this run unrecorded.
            log.SetLog(TaskID)
        End If

    End Sub

    ''' <summary>
    ''' columnID is the table's key column, table its name and bd its database. The HoraInicio and
    ''' HoraTermo column names come from AnoLectivoTempoLectivo's constants for every table, and the
    ''' UPDATE spells them literally, so each table passed in must use exactly those column names.
    ''' </summary>
    Private Sub PreencheTabela(columnID As String, table As String, bd As BdItem)
        Dim us As New UtilService
        Dim log As New GalmelioServices.EnsinoBasico.LogService(TaskName, "")

        ' NULL is replaced by '00:00', which is five characters long, so a NULL field alone never
        ' selects a row. Example: HoraInicio '9:00' (length 4) with HoraTermo '10:00' is selected;
        ' both NULL is not; ' 10:00 ' trims to length 5 and is not selected either.
        Using dt As System.Data.DataTable = SQL.Q(bd, "SELECT " & String.Join(", ", {columnID & " PK", GalmelioDal.DALIDENT.AnoLectivoTempoLectivo.Columns.HoraInicio, GalmelioDal.DALIDENT.AnoLectivoTempoLectivo.Columns.HoraTermo}) & " FROM " & table & " WHERE LEN(LTRIM(RTRIM(ISNULL(" & GalmelioDal.DALIDENT.AnoLectivoTempoLectivo.Columns.HoraInicio & ", '00:00')))) <> 5 OR LEN(LTRIM(RTRIM(ISNULL(" & GalmelioDal.DALIDENT.AnoLectivoTempoLectivo.Columns.HoraTermo & ", '00:00')))) <> 5", SQL.EmptyParam)
            ' The selected rows are logged under this fixed identifier, together with the table
            ' name, before any of them is changed.
            log.SetLog("962AD3AF-5389-4F19-8992-C9DAC8720961", table, dt)

            For Each dr As System.Data.DataRow In dt.Rows
                Dim horaInicio As String = dr.Try(GalmelioDal.DALIDENT.AnoLectivoTempoLectivo.Columns.HoraInicio)
                Dim horaTermo As String = dr.Try(GalmelioDal.DALIDENT.AnoLectivoTempoLectivo.Columns.HoraTermo)

                ' Rows whose two values are both blank after trimming are left unchanged, even
                ' though the query selected them.
                If horaInicio.Trim <> "" OrElse horaTermo.Trim <> "" Then
                    ' Both columns are rewritten together even when only one of them had the wrong
                    ' length, and the row is matched through the PK alias set up in the SELECT.
                    SQL.X(bd, "UPDATE {0} SET HoraInicio = '{1}', HoraTermo = '{2}' WHERE {3} = {4}".FormatWith(table, us.ListarHora(horaInicio), us.ListarHora(horaTermo), columnID, dr.Try("PK", 0)), SQL.EmptyParam)
                End If
            Next

        End Using

    End Sub

    ''' <summary>
    ''' Copies all ten connection strings into the SubSonic provider helpers first and then into the
    ''' SQL helper. The dictionary must hold every one of the ten BdItem keys, because
    ''' Dictionary.Item throws KeyNotFoundException on a missing key, and the strings after it would
    ''' then stay unset.
    ''' </summary>
    Public Sub SetupDataConnections(ByVal connections As System.Collections.Generic.Dictionary(Of GalmelioMais.Core.Shared.BdItem, String)) Implements GalmelioMais.Core.Shared.ITaskGalmelio.SetupDataConnections
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Basico.SetDefaultConnectionString(CType(connections.Item(GalmelioMais.Core.Shared.BdItem.Basico), String))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Ident.SetDefaultConnectionString(CType(connections.Item(GalmelioMais.Core.Shared.BdItem.Ident), String))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Efa.SetDefaultConnectionString(CType(connections.Item(GalmelioMais.Core.Shared.BdItem.Efa), String))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.FModulares.SetDefaultConnectionString(CType(connections.Item(GalmelioMais.Core.Shared.BdItem.FormacaoModular), String))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Imagens.SetDefaultConnectionString(CType(connections.Item(GalmelioMais.Core.Shared.BdItem.Imagens), String))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Misi.SetDefaultConnectionString(CType(connections.Item(GalmelioMais.Core.Shared.BdItem.MISI), String))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Pessoal.SetDefaultConnectionString(CType(connections.Item(GalmelioMais.Core.Shared.BdItem.Pessoal), String))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Profissional.SetDefaultConnectionString(CType(connections.Item(GalmelioMais.Core.Shared.BdItem.Profissional), String))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Recorrente.SetDefaultConnectionString(CType(connections.Item(GalmelioMais.Core.Shared.BdItem.Recorrente), String))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Sase.SetDefaultConnectionString(CType(connections.Item(GalmelioMais.Core.Shared.BdItem.Sase), String))

        ' PreencheTabela's SQL.Q and SQL.X calls pass BdItem.Ident or BdItem.Basico, and both are
        ' set in this block.
        GalmelioMais.Core.SQL.SetConnectionString(GalmelioMais.Core.Shared.BdItem.Basico, CType(connections.Item(GalmelioMais.Core.Shared.BdItem.Basico), String))
        GalmelioMais.Core.SQL.SetConnectionString(GalmelioMais.Core.Shared.BdItem.Ident, CType(connections.Item(GalmelioMais.Core.Shared.BdItem.Ident), String))
        GalmelioMais.Core.SQL.SetConnectionString(GalmelioMais.Core.Shared.BdItem.Efa, CType(connections.Item(GalmelioMais.Core.Shared.BdItem.Efa), String))
        GalmelioMais.Core.SQL.SetConnectionString(GalmelioMais.Core.Shared.BdItem.FormacaoModular, CType(connections.Item(GalmelioMais.Core.Shared.BdItem.FormacaoModular), String))
        GalmelioMais.Core.SQL.SetConnectionString(GalmelioMais.Core.Shared.BdItem.Imagens, CType(connections.Item(GalmelioMais.Core.Shared.BdItem.Imagens), String))
        GalmelioMais.Core.SQL.SetConnectionString(GalmelioMais.Core.Shared.BdItem.MISI, CType(connections.Item(GalmelioMais.Core.Shared.BdItem.MISI), String))
        GalmelioMais.Core.SQL.SetConnectionString(GalmelioMais.Core.Shared.BdItem.Pessoal, CType(connections.Item(GalmelioMais.Core.Shared.BdItem.Pessoal), String))
        GalmelioMais.Core.SQL.SetConnectionString(GalmelioMais.Core.Shared.BdItem.Profissional, CType(connections.Item(GalmelioMais.Core.Shared.BdItem.Profissional), String))
        GalmelioMais.Core.SQL.SetConnectionString(GalmelioMais.Core.Shared.BdItem.Recorrente, CType(connections.Item(GalmelioMais.Core.Shared.BdItem.Recorrente), String))
        GalmelioMais.Core.SQL.SetConnectionString(GalmelioMais.Core.Shared.BdItem.Sase, CType(connections.Item(GalmelioMais.Core.Shared.BdItem.Sase), String))
    End Sub

    ''' <summary>
    ''' Passed as the first argument to the LogService created in Run and in each PreencheTabela
    ''' call.
    ''' </summary>
    Public ReadOnly Property TaskName As String Implements GalmelioMais.Core.Shared.ITaskGalmelio.TaskName
        Get
            Return "Colocar 5 digitos nos campos 'HoraInicio' e 'HoraTermo'"
        End Get
    End Property
End Class
