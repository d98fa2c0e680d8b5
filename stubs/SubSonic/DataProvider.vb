' Stand-in for SubSonic 2 (not served): a data provider is the connection string of one database.
Namespace SubSonic

    Public Class DataProvider

        Public Property Name As String

        Public ReadOnly Property DefaultConnectionString As String

        Public Sub New(name As String)
            Me.Name = name
        End Sub

        Public Sub SetDefaultConnectionString(ligacao As String)
            _DefaultConnectionString = ligacao
        End Sub

        ''' <summary>
        ''' Runs the query through the SQL Server stand-in on this provider's database.
        ''' </summary>
        Friend Function Consultar(sql As String, parametros As IEnumerable(Of SqlClient.SqlParameter)) As DataTable
            Using conn = SqlServer.Servidor.Abrir(DefaultConnectionString)
                Return SqlServer.Servidor.Consultar(conn, sql, parametros)
            End Using
        End Function

        Friend Function Executar(sql As String, parametros As IEnumerable(Of SqlClient.SqlParameter)) As Integer
            Using conn = SqlServer.Servidor.Abrir(DefaultConnectionString)
                Return SqlServer.Servidor.Executar(conn, sql, parametros)
            End Using
        End Function

    End Class

End Namespace
