' Rebuilds the tracking structure for the active school year by handing that year to
' TrackingService. Run has no CanRunTask check, so every call performs the rebuild. Any exception
' is caught and written to a LogService named after Description rather than leaving Run.
' SetupDataConnections registers all ten databases with both the SubSonic provider helpers and the
' SQL helper.
Imports GalmelioMais.Core.Shared
Imports GalmelioMais.Core

Imports System.Data.SqlClient

Imports GalmelioDal
Imports GalmelioDal.DALENSINOBASICO
Imports GalmelioDal.DALIDENT
Imports GalmelioDal.DALFORMACAOMODULAR
Imports GalmelioDal.DALMISI
Imports GalmelioDal.DALPESSOAL
Imports GalmelioDal.DALPROFISSIONAL
Imports GalmelioDal.DALRECORRENTE
Imports GalmelioDal.DALSASE

Imports GalmelioServices
Imports SubSonic

Public Class RecalcularPlanificacao
    Implements ITaskGalmelio

    Public ReadOnly Property Application As GalmelioMais.Core.Shared.AppItem Implements GalmelioMais.Core.Shared.ITaskGalmelio.Application
        Get
            Return AppItem.EnsinoBasico
        End Get
    End Property

    Public ReadOnly Property Description As String Implements GalmelioMais.Core.Shared.ITaskGalmelio.Description
        Get
            Return "Recalcular planificação"
        End Get
    End Property

    Public Sub Run() Implements GalmelioMais.Core.Shared.ITaskGalmelio.Run
        Try
            ' The active year is the AnoLectivo row whose Activo column equals 1, and only its Ano
            ' value is passed on to BuildTrackingStucture.
            Dim anoLectivoActivo As DALIDENT.AnoLectivo = New DALIDENT.AnoLectivo(DALIDENT.AnoLectivo.Columns.Activo, 1)
            Dim ts = New TrackingService()
            ts.BuildTrackingStucture(anoLectivoActivo.Ano)

        Catch ex As Exception
            ' The log is keyed by Description, which differs from the TaskName this class reports.
            Dim log As New GalmelioServices.EnsinoBasico.LogService(Me.Description, "")
            log.SetLog(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the ten connection strings into the SubSonic provider helpers first and then into the
    ''' SQL helper. All ten BdItem keys must be present, because Dictionary.Item throws
    ''' KeyNotFoundException on a missing key and the later strings would then stay unset.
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

        ' The second block sets the same ten strings on the SQL helper. On the SubSonic side
        ' FModulares pairs with BdItem.FormacaoModular and Misi pairs with BdItem.MISI.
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

    Public ReadOnly Property TaskName As String Implements GalmelioMais.Core.Shared.ITaskGalmelio.TaskName
        Get
            Return "Recalcular da planificação"
        End Get
    End Property

    ''' <summary>
    ''' Explicit public parameterless constructor that does no setup; connection strings reach this
    ''' class only through SetupDataConnections.
    ''' </summary>
    Public Sub New()
        'empty
    End Sub
End Class
