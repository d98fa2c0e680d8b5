Imports GalmelioMais.Core

''' <summary>
''' Resizes the two report logos held in LogotiposRelatoriosEnsinoBasico.
''' </summary>
Public Class ResizeSchoolPhotos
    Inherits ResizePhotos
    Implements GalmelioMais.Core.Shared.ITaskGalmelio

    ''' <summary>
    ''' Both calls use the same table and key column. Only the first argument and the image column
    ''' differ. Each call is independent, so they can run in either order.
    ''' </summary>
    Public Sub Run() Implements GalmelioMais.Core.Shared.ITaskGalmelio.Run

        ' Resize comes from the ResizePhotos base class, and this call works on the school logo
        ' held in the LogotipoEscola column; the GUID string and the trailing False are passed
        ' through as given.
        Resize("1425A8B9-CDEA-4F38-9788-64049E6C1CF5", "PK_LogotipoRelatorioEnsinoBasico", "LogotipoEscola", "LogotiposRelatoriosEnsinoBasico", False)

        ' This call differs from the one above only in the GUID string and in naming the
        ' LogotipoMinisterio column, so either logo can be changed without touching the other
        ' call.
        Resize("2465F50C-DEFC-4338-9BD2-4F8A11277E2A", "PK_LogotipoRelatorioEnsinoBasico", "LogotipoMinisterio", "LogotiposRelatoriosEnsinoBasico", False)

    End Sub

    ''' <summary>
    ''' Application always returns the same constant, AppItem.Pessoal, even though the rows this
    ''' task resizes are school report logos rather than staff data.
    ''' </summary>
    Public ReadOnly Property Application As GalmelioMais.Core.Shared.AppItem Implements GalmelioMais.Core.Shared.ITaskGalmelio.Application
        Get
            Return GalmelioMais.Core.Shared.AppItem.Pessoal
        End Get
    End Property

    ''' <summary>
    ''' Description returns a fixed Portuguese text that describes the task, while TaskName returns
    ''' a different, shorter label.
    ''' </summary>
    Public ReadOnly Property Description As String Implements GalmelioMais.Core.Shared.ITaskGalmelio.Description
        Get
            Return "Redimensiona as fotos da escola do regular"
        End Get
    End Property

    ''' <summary>
    ''' Every BdItem used below must be present in connections, or the indexer throws. The mapping
    ''' is identical to the other tasks, including Misi taking SMS and Efa taking
    ''' Escola_Profissional.
    ''' </summary>
    Public Sub SetupDataConnections(connections As System.Collections.Generic.Dictionary(Of GalmelioMais.Core.Shared.BdItem, String)) Implements GalmelioMais.Core.Shared.ITaskGalmelio.SetupDataConnections
        ' The first block gives each SubSonic provider helper its default connection string, and
        ' the second block registers the strings with GalmelioMais.Core.SQL. Each line reads the
        ' dictionary separately, so a missing key throws at that line. Providers set by the
        ' earlier lines then keep their new strings while the later ones are left unset.
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Basico.SetDefaultConnectionString(connections(GalmelioMais.Core.Shared.BdItem.Gestao_Alunos))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Ident.SetDefaultConnectionString(connections(GalmelioMais.Core.Shared.BdItem.Ident))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Efa.SetDefaultConnectionString(connections(GalmelioMais.Core.Shared.BdItem.Escola_Profissional))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.FModulares.SetDefaultConnectionString(connections(GalmelioMais.Core.Shared.BdItem.Formacao_Modular))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Imagens.SetDefaultConnectionString(connections(GalmelioMais.Core.Shared.BdItem.Imagens))
        ' The Misi provider gets the string stored under BdItem.SMS, so a change to that entry
        ' affects both this provider and the SMS entry registered in SQL below.
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Misi.SetDefaultConnectionString(connections(GalmelioMais.Core.Shared.BdItem.SMS))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Pessoal.SetDefaultConnectionString(connections(GalmelioMais.Core.Shared.BdItem.Gestao_Pessoal))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Profissional.SetDefaultConnectionString(connections(GalmelioMais.Core.Shared.BdItem.Profissional))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Recorrente.SetDefaultConnectionString(connections(GalmelioMais.Core.Shared.BdItem.Rede_Recorrente))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Sase.SetDefaultConnectionString(connections(GalmelioMais.Core.Shared.BdItem.Sase))


        ' In this block each BdItem is registered under its own key, so SQL sees SMS and
        ' Escola_Profissional under those names, while the providers above use them for Misi and
        ' Efa.
        GalmelioMais.Core.SQL.SetConnectionString(GalmelioMais.Core.Shared.BdItem.Gestao_Alunos, connections(GalmelioMais.Core.Shared.BdItem.Gestao_Alunos))
        GalmelioMais.Core.SQL.SetConnectionString(GalmelioMais.Core.Shared.BdItem.Ident, connections(GalmelioMais.Core.Shared.BdItem.Ident))
        GalmelioMais.Core.SQL.SetConnectionString(GalmelioMais.Core.Shared.BdItem.Escola_Profissional, connections(GalmelioMais.Core.Shared.BdItem.Escola_Profissional))
        GalmelioMais.Core.SQL.SetConnectionString(GalmelioMais.Core.Shared.BdItem.Formacao_Modular, connections(GalmelioMais.Core.Shared.BdItem.Formacao_Modular))
        GalmelioMais.Core.SQL.SetConnectionString(GalmelioMais.Core.Shared.BdItem.Imagens, connections(GalmelioMais.Core.Shared.BdItem.Imagens))
        GalmelioMais.Core.SQL.SetConnectionString(GalmelioMais.Core.Shared.BdItem.SMS, connections(GalmelioMais.Core.Shared.BdItem.SMS))
        GalmelioMais.Core.SQL.SetConnectionString(GalmelioMais.Core.Shared.BdItem.Gestao_Pessoal, connections(GalmelioMais.Core.Shared.BdItem.Gestao_Pessoal))
        GalmelioMais.Core.SQL.SetConnectionString(GalmelioMais.Core.Shared.BdItem.Profissional, connections(GalmelioMais.Core.Shared.BdItem.Profissional))
        GalmelioMais.Core.SQL.SetConnectionString(GalmelioMais.Core.Shared.BdItem.Rede_Recorrente, connections(GalmelioMais.Core.Shared.BdItem.Rede_Recorrente))
        ' Both blocks cover the same ten BdItem keys, so a new database has to be added to both
        ' blocks, and to the connections dictionary, for the two access paths to stay in step.
        GalmelioMais.Core.SQL.SetConnectionString(GalmelioMais.Core.Shared.BdItem.Sase, connections(GalmelioMais.Core.Shared.BdItem.Sase))
    End Sub

    Public ReadOnly Property TaskName As String Implements GalmelioMais.Core.Shared.ITaskGalmelio.TaskName
        Get
            ' Unlike some other tasks, this name differs from Description. Schedulers that list
            ' tasks by name will show this text.
            Return "Redimensionar logotipos"
        End Get
    End Property
End Class
