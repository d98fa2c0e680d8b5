' Recomputes the data shown in the filters window by handing the task name to
' FiltrosService.Update. SetupDataConnections fills the SubSonic providers and the SQL helper with
' one connection string per BdItem. Run opens nothing itself; it only creates the service and
' passes it TaskName.
Imports GalmelioMais.Core

Public Class CalcularDadosParaFiltros
    Implements GalmelioMais.Core.Shared.ITaskGalmelio

    ''' <summary>
    ''' A new FiltrosService is built on every call, so this class carries no state between runs;
    ''' the TaskName text is the only input.
    ''' </summary>
    Public Sub Run() Implements GalmelioMais.Core.Shared.ITaskGalmelio.Run

        Dim l As New GalmelioServices.GLOBAL_.Filtros.FiltrosService()
        l.Update(TaskName)
    End Sub

    ReadOnly Property Application As GalmelioMais.Core.Shared.AppItem Implements GalmelioMais.Core.Shared.ITaskGalmelio.Application
        Get
            Return GalmelioMais.Core.Shared.AppItem.Galmelio
        End Get
    End Property

    ''' <summary>
    ''' This is the text shown to the host for the task. Unlike in ApagarDatasSituacaoSeMatriculado,
    ''' Description and TaskName differ here.
    ''' </summary>
    Public ReadOnly Property Description As String Implements GalmelioMais.Core.Shared.ITaskGalmelio.Description
        Get
            Return "Calcula os dados apresentados na janela Filtros do programa Inovar Alunos."
        End Get
    End Property

    ''' <summary>
    ''' The body is the same as in ApagarDatasSituacaoSeMatriculado. Each key is read with the
    ''' dictionary indexer, so the dictionary must hold all ten BdItem entries, or a
    ''' KeyNotFoundException stops the setup part way through.
    ''' </summary>
    Public Sub SetupDataConnections(connections As System.Collections.Generic.Dictionary(Of GalmelioMais.Core.Shared.BdItem, String)) Implements GalmelioMais.Core.Shared.ITaskGalmelio.SetupDataConnections
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Basico.SetDefaultConnectionString(connections([Shared].BdItem.Basico))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Ident.SetDefaultConnectionString(connections([Shared].BdItem.Ident))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Efa.SetDefaultConnectionString(connections([Shared].BdItem.Efa))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.FModulares.SetDefaultConnectionString(connections([Shared].BdItem.FModulares))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Imagens.SetDefaultConnectionString(connections([Shared].BdItem.Imagens))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Misi.SetDefaultConnectionString(connections([Shared].BdItem.Misi))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Pessoal.SetDefaultConnectionString(connections([Shared].BdItem.Pessoal))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Profissional.SetDefaultConnectionString(connections([Shared].BdItem.Profissional))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Recorrente.SetDefaultConnectionString(connections([Shared].BdItem.Recorrente))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Sase.SetDefaultConnectionString(connections([Shared].BdItem.Sase))

        ' This second pass gives the same ten strings to the SQL helper, the path used by SQL.X
        ' and SQL.Q elsewhere in this code.
        GalmelioMais.Core.SQL.SetConnectionString([Shared].BdItem.Basico, connections([Shared].BdItem.Basico))
        GalmelioMais.Core.SQL.SetConnectionString([Shared].BdItem.Ident, connections([Shared].BdItem.Ident))
        GalmelioMais.Core.SQL.SetConnectionString([Shared].BdItem.Efa, connections([Shared].BdItem.Efa))
        GalmelioMais.Core.SQL.SetConnectionString([Shared].BdItem.FModulares, connections([Shared].BdItem.FModulares))
        GalmelioMais.Core.SQL.SetConnectionString([Shared].BdItem.Imagens, connections([Shared].BdItem.Imagens))
        GalmelioMais.Core.SQL.SetConnectionString([Shared].BdItem.Misi, connections([Shared].BdItem.Misi))
        GalmelioMais.Core.SQL.SetConnectionString([Shared].BdItem.Pessoal, connections([Shared].BdItem.Pessoal))
        GalmelioMais.Core.SQL.SetConnectionString([Shared].BdItem.Profissional, connections([Shared].BdItem.Profissional))
        GalmelioMais.Core.SQL.SetConnectionString([Shared].BdItem.Recorrente, connections([Shared].BdItem.Recorrente))
        GalmelioMais.Core.SQL.SetConnectionString([Shared].BdItem.Sase, connections([Shared].BdItem.Sase))
    End Sub

    ''' <summary>
    ''' This is also the single argument Run passes to FiltrosService.Update, so changing the text
    ''' changes what the service receives.
    ''' </summary>
    ReadOnly Property TaskName As String Implements GalmelioMais.Core.Shared.ITaskGalmelio.TaskName
        Get
            Return "Calcular dados para a janela de filtros."
        End Get
    End Property

End Class
