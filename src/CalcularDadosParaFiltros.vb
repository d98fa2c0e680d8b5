Imports InovarMais.Core

''' <summary>
''' Task that recomputes the data for the filter window. All the work is done by
''' FiltrosService.Update, which receives TaskName.
''' </summary>
Public Class CalcularDadosParaFiltros
    Implements InovarMais.Core.Shared.ITaskInovar

    Public Sub Run() Implements InovarMais.Core.Shared.ITaskInovar.Run

        Dim l As New InovarServices.GLOBAL_.Filtros.FiltrosService()
        ' The service gets the TaskName text, so editing that string changes what Update receives.
        l.Update(TaskName)
    End Sub

    ReadOnly Property Application As InovarMais.Core.Shared.AppItem Implements InovarMais.Core.Shared.ITaskInovar.Application
        Get
            Return InovarMais.Core.Shared.AppItem.Inovar
        End Get
    End Property

    Public ReadOnly Property Description As String Implements InovarMais.Core.Shared.ITaskInovar.Description
        Get
            Return "Calcula os dados apresentados na janela Filtros do programa Inovar Alunos."
        End Get
    End Property

    ''' <summary>
    ''' All ten BdItem keys must be present because each one is read with the indexer. A missing key
    ''' throws KeyNotFoundException after the earlier connections have already been set. The
    ''' SubSonic providers and the SQL helper get the same string for each database.
    ''' </summary>
    Public Sub SetupDataConnections(connections As System.Collections.Generic.Dictionary(Of InovarMais.Core.Shared.BdItem, String)) Implements InovarMais.Core.Shared.ITaskInovar.SetupDataConnections
        InovarDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Basico.SetDefaultConnectionString(connections([Shared].BdItem.Basico))
        InovarDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Ident.SetDefaultConnectionString(connections([Shared].BdItem.Ident))
        InovarDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Efa.SetDefaultConnectionString(connections([Shared].BdItem.Efa))
        InovarDal.SubSonicHelper.Provider.SubsonicProviderHelpers.FModulares.SetDefaultConnectionString(connections([Shared].BdItem.FModulares))
        InovarDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Imagens.SetDefaultConnectionString(connections([Shared].BdItem.Imagens))
        InovarDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Misi.SetDefaultConnectionString(connections([Shared].BdItem.Misi))
        InovarDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Pessoal.SetDefaultConnectionString(connections([Shared].BdItem.Pessoal))
        InovarDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Profissional.SetDefaultConnectionString(connections([Shared].BdItem.Profissional))
        InovarDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Recorrente.SetDefaultConnectionString(connections([Shared].BdItem.Recorrente))
        InovarDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Sase.SetDefaultConnectionString(connections([Shared].BdItem.Sase))

        InovarMais.Core.SQL.SetConnectionString([Shared].BdItem.Basico, connections([Shared].BdItem.Basico))
        InovarMais.Core.SQL.SetConnectionString([Shared].BdItem.Ident, connections([Shared].BdItem.Ident))
        InovarMais.Core.SQL.SetConnectionString([Shared].BdItem.Efa, connections([Shared].BdItem.Efa))
        InovarMais.Core.SQL.SetConnectionString([Shared].BdItem.FModulares, connections([Shared].BdItem.FModulares))
        InovarMais.Core.SQL.SetConnectionString([Shared].BdItem.Imagens, connections([Shared].BdItem.Imagens))
        InovarMais.Core.SQL.SetConnectionString([Shared].BdItem.Misi, connections([Shared].BdItem.Misi))
        InovarMais.Core.SQL.SetConnectionString([Shared].BdItem.Pessoal, connections([Shared].BdItem.Pessoal))
        InovarMais.Core.SQL.SetConnectionString([Shared].BdItem.Profissional, connections([Shared].BdItem.Profissional))
        InovarMais.Core.SQL.SetConnectionString([Shared].BdItem.Recorrente, connections([Shared].BdItem.Recorrente))
        InovarMais.Core.SQL.SetConnectionString([Shared].BdItem.Sase, connections([Shared].BdItem.Sase))
    End Sub

    ReadOnly Property TaskName As String Implements InovarMais.Core.Shared.ITaskInovar.TaskName
        Get
            Return "Calcular dados para a janela de filtros."
        End Get
    End Property

End Class
