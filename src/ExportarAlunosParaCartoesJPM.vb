' Runs as a task of the Basico application that finds the active school year and hands it to
' API.ListarCaminhoFicheiro, together with an "i9" folder under the temporary path. Run builds the
' API from four connection strings read back through SQL.GetConnectionString. SetupDataConnections
' fills those strings from the host's dictionary, so Run relies on it having been called first.
Imports System.IO
Imports GalmelioMais.Auxilio.ExportarAlunosParaCartoesJPM
Imports GalmelioServices
Imports GalmelioServices.EnsinoBasico
Imports GalmelioMais.Core
Imports GalmelioMais.Core.Shared
Imports GalmelioDal.SubSonicHelper.Provider

Public Class ExportarAlunosParaCartoesJPM
    Implements ITaskGalmelio

    Public ReadOnly Property Application As AppItem Implements ITaskGalmelio.Application
        Get
            Return AppItem.Basico
        End Get
    End Property

    Public ReadOnly Property Description As String Implements ITaskGalmelio.Description
        Get
            Return "Exportar alunos para Cartão JPM"
        End Get
    End Property

    Public Sub Run() Implements ITaskGalmelio.Run
        Dim api As API
        Dim anoLectivoService As New AnoLectivoService()

        ' The active year is looked up once, with the literal argument 1, and passed unchanged as
        ' the first argument of ListarCaminhoFicheiro.
        Dim anoLectivoActual As Integer = anoLectivoService.GetAnoLectivoActivo(1)
        ' Only four of the ten stored connections reach the API, in this order: Ident, Basico,
        ' Profissional, Recorrente.
        api = New API(SQL.GetConnectionString(BdItem.Ident), SQL.GetConnectionString(BdItem.Basico), SQL.GetConnectionString(BdItem.Profissional), SQL.GetConnectionString(BdItem.Recorrente))

        ' Path.Combine appends "i9" to the current user's temporary folder; Run itself neither
        ' creates nor checks that folder.
        api.ListarCaminhoFicheiro(anoLectivoActual, Path.Combine(Path.GetTempPath(), "i9"))
    End Sub

    ''' <summary>
    ''' Each of the ten connections is stored twice, once as the SubSonic provider default and once
    ''' in SQL. A key absent from the dictionary throws KeyNotFoundException at its line, and the
    ''' connections set before it stay set.
    ''' </summary>
    Public Sub SetupDataConnections(connections As System.Collections.Generic.Dictionary(Of GalmelioMais.Core.Shared.BdItem, String)) Implements GalmelioMais.Core.Shared.ITaskGalmelio.SetupDataConnections
        SubsonicProviderHelpers.Basico.SetDefaultConnectionString(connections(BdItem.Basico))
        SubsonicProviderHelpers.Ident.SetDefaultConnectionString(connections(BdItem.Ident))
        SubsonicProviderHelpers.Efa.SetDefaultConnectionString(connections(BdItem.Efa))
        SubsonicProviderHelpers.FModulares.SetDefaultConnectionString(connections(BdItem.FModulares))
        SubsonicProviderHelpers.Imagens.SetDefaultConnectionString(connections(BdItem.Imagens))
        SubsonicProviderHelpers.Misi.SetDefaultConnectionString(connections(BdItem.Misi))
        SubsonicProviderHelpers.Pessoal.SetDefaultConnectionString(connections(BdItem.Pessoal))
        SubsonicProviderHelpers.Profissional.SetDefaultConnectionString(connections(BdItem.Profissional))
        SubsonicProviderHelpers.Recorrente.SetDefaultConnectionString(connections(BdItem.Recorrente))
        SubsonicProviderHelpers.Sase.SetDefaultConnectionString(connections(BdItem.Sase))
        SQL.SetConnectionString(BdItem.Basico, connections(BdItem.Basico))
        SQL.SetConnectionString(BdItem.Ident, connections(BdItem.Ident))
        SQL.SetConnectionString(BdItem.Efa, connections(BdItem.Efa))
        SQL.SetConnectionString(BdItem.FModulares, connections(BdItem.FModulares))
        SQL.SetConnectionString(BdItem.Imagens, connections(BdItem.Imagens))
        SQL.SetConnectionString(BdItem.Misi, connections(BdItem.Misi))
        SQL.SetConnectionString(BdItem.Pessoal, connections(BdItem.Pessoal))
        SQL.SetConnectionString(BdItem.Profissional, connections(BdItem.Profissional))
        SQL.SetConnectionString(BdItem.Recorrente, connections(BdItem.Recorrente))
        SQL.SetConnectionString(BdItem.Sase, connections(BdItem.Sase))
    End Sub

    Public ReadOnly Property TaskName As String Implements ITaskGalmelio.TaskName
        Get
            Return "Exportar alunos para Cartão JPM"
        End Get
    End Property
End Class
