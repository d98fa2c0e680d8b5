' Rebuilds the stored data warehouse for each year that already has a DataWareHouse file. Run
' reads those years from the Imagens database. For each year it builds the warehouse with
' DataWareHouseLoader, serialises it to JSON and replaces the stored file. It then resets
' professional statistics when that subsystem exists. After the loop it clears
' DataWareHouseMemoryCache. Progress and errors go through LogService under "TaskUpdater".
' SetupDataConnections logs which databases were supplied before registering their strings.
Imports System.Text
Imports DW
Imports GalmelioMais.Core
Imports GalmelioMais.Core.Extensions
Imports GalmelioMais.Core.Extensions.Data
Imports GalmelioMais.Core.Shared
Imports GalmelioMais.Core.SQL
Imports GalmelioServices
Imports GalmelioServices.EnsinoBasico
Imports ServiceStack.Text

Public Class RecarregaDataWareHouse
    Implements ITaskGalmelio

    ''' <summary>
    ''' Fixed identifier of this task; it is not part of ITaskGalmelio.
    ''' </summary>
    ReadOnly Property TaskID As String
        Get
            Return "4B8ED4E5-6E74-4093-8B76-FA6954D31205"
        End Get
    End Property

    Public Sub Run() Implements ITaskGalmelio.Run

        ' School 1 is read straight from the DAL. The region flag comes from comparing Fk_Dre with
        ' 6, not from a service call.
        Dim escola As New GalmelioDal.DALIDENT.Escola(1)

        Dim IsAçores = (escola.Fk_Dre = 6)
        Dim nif As String = escola.Nif

        ' The query keeps the id from character 15 onward and casts it to INT. "DataWareHouse#" is
        ' 14 characters, so an id such as "DataWareHouse#42" gives 42. Distinct is then applied
        ' over the ano column.
        Dim anos = Q(BdItem.Imagens, "SELECT CAST( SUBSTRING ( id ,15 , len(id) ) AS INT ) ano   FROM Ficheiros where id like '%DataWareHouse#%'", GalmelioMais.Core.SQL.EmptyParam).Distinct("ano")

        Dim logService As New LogService("TaskUpdater", "")

        ' Each year has its own Try, so a failure is logged and the loop moves on to the next
        ' year.
        For Each ano In anos
            Try
                logService.SetLog("Recalculo ", "Inicio o recalculo", Nothing, "")

                ' The warehouse is built and serialised before the old file is deleted. If the
                ' build throws, the stored file for that year stays in place.
                Dim wareHouse = New DataWareHouseLoader(ano, IsAçores, nif, Nothing).GetWareHouse.ToJson()

                logService.SetLog("Recalculo ", "Inicia o apagar", Nothing, "")

                ' Between Delete and SaveDB the year has no stored file. If SaveDB throws, the
                ' outer Catch logs it and the year stays without a file.
                FilesDataWareHouse.Delete(ano)

                logService.SetLog("Recalculo ", "Guarda DW", Nothing, "")

                FilesDataWareHouse.SaveDB(ano, wareHouse)

                Dim temProf = SubSistema.TemProfissional(False)

                logService.SetLog("Recalculo ", "Calcula Profissional - " & temProf, Nothing, "")
                ' This inner Try keeps a professional-statistics failure from reaching the outer
                ' Catch, because the warehouse for this year has already been saved.
                Try
                    If temProf Then
                        GalmelioProfissionalDAL.EstatisticaProfissional.ResetAll(ano)
                    End If
                Catch ex As Exception
                    logService.SetLog("Recalculo ", "Erro Profissional » " & ex.ToString, Nothing, "")
                End Try

                logService.SetLog("Recalculo ", "Terminou Profissional", Nothing, "")

                logService.SetLog("Recalculo ", "Termina tarefa", Nothing, "")


            Catch ex2 As Exception
                ' Walks the InnerException chain, appending the message and stack trace of each
                ' level with a blank line between levels, so the whole chain ends up in one log
                ' entry.
                Dim ex3 = ex2.InnerException
                Dim sb As New StringBuilder
                sb.AppendLine(ex2.Message).AppendLine(ex2.StackTrace)
                While ex3 IsNot Nothing
                    sb.AppendLine.AppendLine(ex3.Message).AppendLine(ex3.StackTrace)
                    ex3 = ex3.InnerException
                End While
                logService.SetLog("Recalculo ", sb.ToString, Nothing, "")
            End Try


        Next

        ' This line is reached even if every year failed, because those failures are caught inside
        ' the loop. It is skipped only if the years query itself throws.
        DataWareHouseMemoryCache.ClearAllWareHouses()

    End Sub

    Public ReadOnly Property Application As AppItem Implements ITaskGalmelio.Application
        Get
            Return AppItem.Pessoal
        End Get
    End Property

    Public ReadOnly Property Description As String Implements ITaskGalmelio.Description
        Get
            Return "Recarregar DataWareHouse"
        End Get
    End Property

    Public Sub SetupDataConnections(connections As System.Collections.Generic.Dictionary(Of BdItem, String)) Implements ITaskGalmelio.SetupDataConnections

        ' The supplied keys are logged before the lookups below, which throw KeyNotFoundException
        ' for any missing BdItem.
        Dim l As New GalmelioServices.EnsinoBasico.LogService("TaskUpdater", "")

        Dim s = New StringBuilder
        For Each k In connections
            s.AppendLine(k.Key.GetDescription)
        Next

        l.SetLog("Recalculo ", s.ToString, Nothing, "")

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
            ' TaskName returns Description, so both show "Recarregar DataWareHouse".
            Return Description
        End Get
    End Property
End Class
