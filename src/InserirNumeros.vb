' Fills table dbo.Numbers in the Imagens database with the integers 1 to 1000000, one row each,
' and emails the final maximum. Run checks the current maximum, creates the table, fills the gap
' with a T-SQL loop and then reads the maximum again. Because the loop resumes from the stored
' maximum, a run stopped part way is completed by the next one.
Imports GalmelioMais.Core
Imports GalmelioMais.Core.Extensions.Data
Imports GalmelioMais.Core.Shared
Imports GalmelioDal.SubSonicHelper.Provider

Public Class InserirNumeros
    Implements ITaskGalmelio

    Public ReadOnly Property Application As AppItem Implements ITaskGalmelio.Application
        Get
            Return AppItem.Basico
        End Get
    End Property

    Public ReadOnly Property Description As String Implements ITaskGalmelio.Description
        Get
            Return String.Empty
        End Get
    End Property

    Public Sub Run() Implements ITaskGalmelio.Run
        ' Any exception from this check, such as one from a missing table, is swallowed so Run
        ' goes on to create and fill the table; only a maximum of at least 1000000 ends Run early.
        Try
            Using Teste = Q(BdItem.Imagens, "select max(number) from numbers")
                If Teste.FirstCell(Of Integer)(0) >= 1000000 Then Exit Sub
            End Using
        Catch
        End Try

        ' The CREATE fails when the table already exists, and that error is ignored along with any
        ' other from this statement.
        Try
            X_NoTrans(BdItem.Imagens, "CREATE TABLE dbo.Numbers (Number INT PRIMARY KEY)", 30)
        Catch
        End Try
        ' The loop starts at isnull(max(number), 0) + 1, so with 250000 rows already present it
        ' inserts 250001 to 1000000, one INSERT per value; the primary key rejects any value
        ' inserted twice.
        X_NoTrans(BdItem.Imagens, "declare @n as int; select @n = isnull(max(number), 0) from numbers; while (@n < 1000000) begin insert into numbers (number) values (@n + 1); set @n += 1; end", 600)

        ' The maximum after filling is sent as plain text under TaskName to a fixed recipient from
        ' Email.EMAILS.
        Using Teste = Q(BdItem.Imagens, "select max(number) from numbers")
            Email.Send(TaskName, Teste.FirstCell(Of Integer)(0).ToString, Email.EMAILS.CyleRo)
        End Using

    End Sub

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
            Return "Tabela números"

        End Get
    End Property
End Class
