' Refreshes cached chart data for school 1. SetupDataConnections points the SubSonic providers and
' the GalmelioMais.Core.SQL helper at the caller's connection strings. Run first gets the active
' year and the Açores flag for that school, then initialises and resets DataWareHouseMemoryCache.
' It then loads the GalmelioServices assembly by reflection, and for each concrete type that
' implements IResetable it creates an instance and calls Init, Reset and TryDispose in that order.
Imports GalmelioServices
Imports GalmelioMais.Core.Extensions

''' <summary>
''' Rebuilds the in-memory warehouse cache and then every concrete IResetable in GalmelioServices,
''' all for the active year of school 1.
''' </summary>
Public Class RecalcularGraficos
    Implements GalmelioMais.Core.Shared.ITaskGalmelio
    Public Sub Run() Implements GalmelioMais.Core.Shared.ITaskGalmelio.Run

        Dim ALService As New EnsinoBasico.AnoLectivoService
        Dim escolaService As New GLOBAL_.EscolaService
        ' The same school id 1 feeds the year lookup, the Açores check and the school data below,
        ' so all three must change together or they will describe different schools.
        Dim AnoLectivo As Integer = ALService.GetAnoLectivoActivo(1)
        Dim IsAcores As Boolean = escolaService.VerificaEscolaAcores(1)


        Dim escola = escolaService.Get_DadosEscola(1)
        ' Init takes the year, the region flag and the school's Nif before Reset runs. Reset takes
        ' the region and the year again, in the opposite argument order to Init.
        GalmelioServices.DataWareHouseMemoryCache.Init(AnoLectivo, IsAcores, escola.Nif, False)
        GalmelioServices.DataWareHouseMemoryCache.Reset(IsAcores, AnoLectivo)


        ' Loading by name throws if the assembly cannot be found. At that point the memory cache
        ' has already been reset, but no IResetable has run yet.
        Dim ass = Reflection.Assembly.Load("GalmelioServices")
        Dim types As IEnumerable(Of Type)

        ' When some types fail to load, GetTypes throws ReflectionTypeLoadException. Its Types
        ' array still holds the types that did load, with Nothing in place of each failure, so the
        ' loop below can still work through the rest.
        Try
            types = ass.GetTypes
        Catch ex As Reflection.ReflectionTypeLoadException
            types = ex.Types
        End Try

        ass.TryDispose

        For Each type In types
            ' The Nothing test skips the failed slots from the partial load. IsAbstract is also
            ' true for interfaces, so IResetable itself is skipped, as is any class Activator
            ' could not create.
            If type IsNot Nothing AndAlso Not type.IsAbstract AndAlso type.Implements(GetType(GalmelioServices.IResetable)) Then
                ' CreateInstance needs a public parameterless constructor; otherwise it throws
                ' MissingMethodException.
                Dim obj As IResetable = TryCast(Activator.CreateInstance(type), GalmelioServices.IResetable)
                ' Each instance gets the same year, region and Nif as the memory cache. Nothing
                ' here catches exceptions, so one failing Init or Reset stops every type after it.
                obj.Init(AnoLectivo, IsAcores, escola.Nif)
                obj.Reset()
                obj.TryDispose
            End If
        Next


    End Sub

    Public ReadOnly Property Application As GalmelioMais.Core.Shared.AppItem Implements GalmelioMais.Core.Shared.ITaskGalmelio.Application
        Get
            Return GalmelioMais.Core.Shared.AppItem.Pessoal
        End Get
    End Property

    Public ReadOnly Property Description As String Implements GalmelioMais.Core.Shared.ITaskGalmelio.Description
        Get
            Return "Recalcular gráficos"
        End Get
    End Property

    ''' <summary>
    ''' Each key is read with the dictionary indexer, so a missing BdItem throws
    ''' KeyNotFoundException. The provider names do not match the keys one to one: for example,
    ''' Basico takes Gestao_Alunos, Efa takes Escola_Profissional and Misi takes SMS.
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


        ' Registers the same ten strings again, keyed by BdItem, with the SQL helper that the Q
        ' and X calls use.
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
            ' TaskName returns Description, so both show "Recalcular gráficos".
            Return Description
        End Get
    End Property
End Class
