' The scheduler host's part: sets the connections, creates the task, calls its method and prints what comes back.
Imports System.Configuration
Imports GalmelioMais.Core
Imports GalmelioMais.Core.Shared
Imports GalmelioDal.SubSonicHelper.Provider
Imports ServiceStack

Public Module Program

    Public Function Main(args() As String) As Integer
        If args.Length = 0 Then
            Console.Error.WriteLine("RunTask <Class> [Method] [args...]")
            Return 2
        End If
        Dim ligacoes As New Dictionary(Of BdItem, String)
        For Each cs As ConnectionStringSettings In ConfigurationManager.ConnectionStrings
            Dim bd As BdItem
            If [Enum].TryParse(cs.Name, bd) Then ligacoes(bd) = cs.ConnectionString
        Next
        Preparar(ligacoes)
        Dim resultado = Correr(ligacoes, args(0), If(args.Length > 1, args(1), "Run"), args.Skip(2).ToArray())
        If resultado IsNot Nothing Then Console.WriteLine(StringExtensions.ToJson(resultado))
        Return 0
    End Function

    ''' <summary>
    ''' Points the SQL helper and the SubSonic provider of each database at its connection string.
    ''' </summary>
    Public Sub Preparar(ligacoes As Dictionary(Of BdItem, String))
        For Each par In ligacoes
            SQL.SetConnectionString(par.Key, par.Value)
        Next
        ' A BdItem's name may be any of its aliases, so each provider is found by its own name.
        For Each propriedade In GetType(SubsonicProviderHelpers).GetProperties()
            Dim bd = DirectCast([Enum].Parse(GetType(BdItem), propriedade.Name), BdItem)
            If ligacoes.ContainsKey(bd) Then DirectCast(propriedade.GetValue(Nothing), SubSonic.DataProvider).SetDefaultConnectionString(ligacoes(bd))
        Next
    End Sub

    ''' <summary>
    ''' Creates RalreBex.&lt;classe&gt;, hands an ITaskGalmelio its connections and calls the method.
    ''' </summary>
    Public Function Correr(ligacoes As Dictionary(Of BdItem, String), classe As String, metodo As String, args() As Object) As Object
        Dim tarefa = Activator.CreateInstance(GetType(RalreBex.ApagarDatasSituacaoSeMatriculado).Assembly.GetType("RalreBex." & classe, True))
        If TypeOf tarefa Is ITaskGalmelio Then DirectCast(tarefa, ITaskGalmelio).SetupDataConnections(ligacoes)
        Return CallByName(tarefa, metodo, CallType.Method, args)
    End Function

End Module
