Imports InovarMais.Core

''' <summary>
''' Clears DataSituacaoDaMatricula on every enrolment whose FK_SituacaoDaMatricula is 1 and stamps
''' each changed row with this task's ID.
''' </summary>
Public Class ApagarDatasSituacaoSeMatriculado
    Implements InovarMais.Core.Shared.ITaskInovar


    ReadOnly Property Application As InovarMais.Core.Shared.AppItem Implements InovarMais.Core.Shared.ITaskInovar.Application
        Get
            Return InovarMais.Core.Shared.AppItem.Inovar
        End Get
    End Property

    ReadOnly Property Description As String Implements InovarMais.Core.Shared.ITaskInovar.Description
        Get
            Return "Apagar datas de situação da matricula se situação matriculado"
        End Get
    End Property

    Public ReadOnly Property TaskID As String Implements InovarMais.Core.Shared.ITaskInovar.TaskID
        Get
            ' The update writes this ID into ModifiedBy and the log records it, so changing it
            ' separates later changes from those already made.
            Return "52372DE3-C1D7-49FC-AC0F-ACA84E6B8677"
        End Get
    End Property

    Public Sub Run() Implements InovarMais.Core.Shared.ITaskInovar.Run
        Dim log As New InovarServices.EnsinoBasico.LogService(TaskName())
        ' Rows whose date is already null are left out, so a rerun only touches rows whose date
        ' was set again after the last run.
        InovarMais.Core.SQL.X([Shared].BdItem.Basico, "update M_Matricula set DataSituacaoDaMatricula = null, ModifiedBy = '" & TaskID & "', ModifiedOn = getdate() where FK_SituacaoDaMatricula = 1 and DataSituacaoDaMatricula is not null")
        ' If the update throws, this line is never reached and no log entry is written.
        log.SetLog(Me.TaskID)
    End Sub

    ''' <summary>
    ''' The indexer needs all ten BdItem keys in the dictionary. A missing key throws
    ''' KeyNotFoundException partway through, and the connections set before it stay set. Each
    ''' database gets the same string in SubSonic and in the SQL helper.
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
            Return "Apagar datas de situação da matricula se situação matriculado"
        End Get
    End Property
End Class
