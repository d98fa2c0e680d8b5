' Moves rows older than NUMBER_DAYS_LOGS_TO_STAY days from D_Log in the Gestao_Alunos database to
' dbo.Log in the Imagens database. Run loops: it reads the oldest CreatedOn and stops once that
' date falls inside the retention window. Otherwise it moves up to 50 rows with a single DELETE …
' OUTPUT … INTO statement, so the insert and the removal happen together. SetupDataConnections
' registers the connection strings with the SubSonic providers and the SQL helper.
Imports GalmelioMais.Core.Extensions
Imports GalmelioMais.Core.Extensions.Data

Public Class SendOldLogsToArchiveDataBase
    Implements GalmelioMais.Core.Shared.ITaskGalmelio

    ''' <summary>
    ''' The same day count sets the cutoff in Run and appears in the Description and TaskName text.
    ''' </summary>
    Const NUMBER_DAYS_LOGS_TO_STAY As Integer = 15

    Public Sub Run() Implements GalmelioMais.Core.Shared.ITaskGalmelio.Run

        While True
            ' Style 120 returns "yyyy-mm-dd hh:mi:ss", which CDate can read. The argument is the
            ' fallback when no row comes back. Today's date is never older than the cutoff, so an
            ' empty table ends the loop. The order by reads the oldest row.
            Dim firstDateString = GalmelioMais.Core.SQL.Q(GalmelioMais.Core.Shared.BdItem.Gestao_Alunos, "select top 1 convert(varchar, CreatedOn, 120) from D_Log order by CreatedOn", GalmelioMais.Core.SQL.EmptyParam) _
                .FirstCell(Of String)(Now.To_yyyymmdd_ZeroPadded)

            Dim firstDate = CDate(firstDateString)

            ' The cutoff is recomputed on each pass. For example, if the oldest row is 20 days
            ' old, it is not later than now minus 15 days, so a batch is moved; if it is 10 days
            ' old, Run returns.
            If firstDate > Now.AddDays(-NUMBER_DAYS_LOGS_TO_STAY) Then
                ' This is the only way out of the While True loop.
                Exit Sub
            End If

            ' The WHERE clause uses a cutoff taken a moment later than the check above, so the
            ' oldest row always qualifies and each pass removes at least one row. The destination
            ' is named database.dbo.Log, built from GetBdName, so the target database must be
            ' reachable under that name from the Gestao_Alunos connection. The OUTPUT clause has
            ' no column list, so dbo.Log must take these nine values in this order: seven deleted
            ' columns, getdate() and an empty string.
            GalmelioMais.Core.SQL.X(GalmelioMais.Core.Shared.BdItem.Gestao_Alunos, _
             "DELETE TOP (50) FROM D_Log " & _
             "OUTPUT deleted.IP, deleted.Tipo, deleted.Descricao, deleted.Ficheiro, deleted.NomeFicheiro, deleted.CreatedOn, deleted.CreatedBy, getdate(), '' " & _
             "INTO {0}.dbo.Log WHERE CreatedOn < @limite".FormatWith(GalmelioMais.Core.SQL.GetBdName(GalmelioMais.Core.Shared.BdItem.Imagens)), 600, New List(Of System.Data.SqlClient.SqlParameter) From {GalmelioMais.Core.SQL.Parameter("@limite", Now.AddDays(-NUMBER_DAYS_LOGS_TO_STAY))})
        End While

    End Sub

    Public ReadOnly Property Application As GalmelioMais.Core.Shared.AppItem Implements GalmelioMais.Core.Shared.ITaskGalmelio.Application
        Get
            Return GalmelioMais.Core.Shared.AppItem.Pessoal
        End Get
    End Property

    Public ReadOnly Property Description As String Implements GalmelioMais.Core.Shared.ITaskGalmelio.Description
        Get
            ' FormatWith puts the constant into {0}, giving "… com mais de 15 dias".
            Return "Mover logs da base de dados do alunos para a de arquivos (imagens) com mais de {0} dias".FormatWith(NUMBER_DAYS_LOGS_TO_STAY)
        End Get
    End Property

    ''' <summary>
    ''' Each key is read with the dictionary indexer, so a missing BdItem throws
    ''' KeyNotFoundException.
    ''' </summary>
    Public Sub SetupDataConnections(connections As System.Collections.Generic.Dictionary(Of GalmelioMais.Core.Shared.BdItem, String)) Implements GalmelioMais.Core.Shared.ITaskGalmelio.SetupDataConnections
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Basico.SetDefaultConnectionString(connections(GalmelioMais.Core.Shared.BdItem.Gestao_Alunos))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Ident.SetDefaultConnectionString(connections(GalmelioMais.Core.Shared.BdItem.Ident))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Efa.SetDefaultConnectionString(connections(GalmelioMais.Core.Shared.BdItem.Escola_Profissional))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.FModulares.SetDefaultConnectionString(connections(GalmelioMais.Core.Shared.BdItem.Formacao_Modular))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Imagens.SetDefaultConnectionString(connections(GalmelioMais.Core.Shared.BdItem.Imagens))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Misi.SetDefaultConnectionString(connections(GalmelioMais.Core.Shared.BdItem.SMS))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Pessoal.SetDefaultConnectionString(connections(GalmelioMais.Core.Shared.BdItem.Gestao_Pessoal))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Profissional.SetDefaultConnectionString(connections(GalmelioMais.Core.Shared.BdItem.Profissional))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Recorrente.SetDefaultConnectionString(connections(GalmelioMais.Core.Shared.BdItem.Rede_Recorrente))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Sase.SetDefaultConnectionString(connections(GalmelioMais.Core.Shared.BdItem.Sase))


        GalmelioMais.Core.SQL.SetConnectionString(GalmelioMais.Core.Shared.BdItem.Gestao_Alunos, connections(GalmelioMais.Core.Shared.BdItem.Gestao_Alunos))
        GalmelioMais.Core.SQL.SetConnectionString(GalmelioMais.Core.Shared.BdItem.Ident, connections(GalmelioMais.Core.Shared.BdItem.Ident))
        GalmelioMais.Core.SQL.SetConnectionString(GalmelioMais.Core.Shared.BdItem.Escola_Profissional, connections(GalmelioMais.Core.Shared.BdItem.Escola_Profissional))
        GalmelioMais.Core.SQL.SetConnectionString(GalmelioMais.Core.Shared.BdItem.Formacao_Modular, connections(GalmelioMais.Core.Shared.BdItem.Formacao_Modular))
        GalmelioMais.Core.SQL.SetConnectionString(GalmelioMais.Core.Shared.BdItem.Imagens, connections(GalmelioMais.Core.Shared.BdItem.Imagens))
        GalmelioMais.Core.SQL.SetConnectionString(GalmelioMais.Core.Shared.BdItem.SMS, connections(GalmelioMais.Core.Shared.BdItem.SMS))
        GalmelioMais.Core.SQL.SetConnectionString(GalmelioMais.Core.Shared.BdItem.Gestao_Pessoal, connections(GalmelioMais.Core.Shared.BdItem.Gestao_Pessoal))
        GalmelioMais.Core.SQL.SetConnectionString(GalmelioMais.Core.Shared.BdItem.Profissional, connections(GalmelioMais.Core.Shared.BdItem.Profissional))
        GalmelioMais.Core.SQL.SetConnectionString(GalmelioMais.Core.Shared.BdItem.Rede_Recorrente, connections(GalmelioMais.Core.Shared.BdItem.Rede_Recorrente))
        GalmelioMais.Core.SQL.SetConnectionString(GalmelioMais.Core.Shared.BdItem.Sase, connections(GalmelioMais.Core.Shared.BdItem.Sase))
    End Sub

    Public ReadOnly Property TaskName As String Implements GalmelioMais.Core.Shared.ITaskGalmelio.TaskName
        Get
            ' Unlike the other tasks, TaskName is a shorter text than Description, though it
            ' carries the same day count.
            Return "Mover logs com mais de {0} dias".FormatWith(NUMBER_DAYS_LOGS_TO_STAY)
        End Get
    End Property
End Class
