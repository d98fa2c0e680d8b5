' Clears the situation date on enrollment rows in the Basico database whose situation key is 1,
' stamps each changed row with the task ID and the server time, then writes a log entry.
' SetupDataConnections gives every connection string to both the SubSonic providers and the SQL
' helper, and Run relies on the Basico string already being set there. Application, Description
' and TaskName describe the task to the host, and TaskName also names the log.
Imports GalmelioMais.Core

Public Class ApagarDatasSituacaoSeMatriculado
    Implements GalmelioMais.Core.Shared.ITaskGalmelio


    ReadOnly Property Application As GalmelioMais.Core.Shared.AppItem Implements GalmelioMais.Core.Shared.ITaskGalmelio.Application
        Get
            Return GalmelioMais.Core.Shared.AppItem.Galmelio
        End Get
    End Property

    ReadOnly Property Description As String Implements GalmelioMais.Core.Shared.ITaskGalmelio.Description
        Get
            Return "Apagar datas de situação da matricula se situação matriculado"
        End Get
    End Property

    ''' <summary>
    ''' This is not part of the interface. Run uses this fixed GUID text both as the ModifiedBy
    ''' value written into the rows and as the key of the log entry.
    ''' </summary>
    Public ReadOnly Property TaskID As String
        Get
            Return "52372DE3-C1D7-49FC-AC0F-ACA84E6B8677"
        End Get
    End Property

    Public Sub Run() Implements GalmelioMais.Core.Shared.ITaskGalmelio.Run
        Dim log As New GalmelioServices.EnsinoBasico.LogService(TaskName())
        ' Only rows with situation 1 that still have a date are updated, so a second run changes
        ' nothing unless a date was set again in between. The TaskID text is concatenated straight
        ' into the SQL literal.
        GalmelioMais.Core.SQL.X([Shared].BdItem.Basico, "update M_Matricula set DataSituacaoDaMatricula = null, ModifiedBy = '" & TaskID & "', ModifiedOn = getdate() where FK_SituacaoDaMatricula = 1 and DataSituacaoDaMatricula is not null")
        ' This line is reached only if the update did not throw, so a failed update leaves no log
        ' entry.
        log.SetLog(Me.TaskID)
    End Sub

    ''' <summary>
    ''' Each BdItem is read with the dictionary indexer, so a missing key throws
    ''' KeyNotFoundException and stops the remaining assignments. This first block configures the
    ''' SubSonic data-access providers.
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

        ' The same strings are registered again with the SQL helper, which is what SQL.X in Run
        ' connects through.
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

    ReadOnly Property TaskName As String Implements GalmelioMais.Core.Shared.ITaskGalmelio.TaskName
        Get
            Return "Apagar datas de situação da matricula se situação matriculado"
        End Get
    End Property
End Class
