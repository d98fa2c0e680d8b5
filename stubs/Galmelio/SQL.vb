' Stand-in for the framework's SQL helper: runs the tasks' SQL through the SQL Server stand-in.
Imports System.Data.SqlClient
Imports GalmelioMais.Core.Shared

Namespace GalmelioMais.Core

    Public Module SQL

        Private ReadOnly _ligacoes As New Dictionary(Of BdItem, String)

        Public ReadOnly Property EmptyParam As SqlParameter()
            Get
                Return New SqlParameter() {}
            End Get
        End Property

        Public Sub SetConnectionString(bd As BdItem, ligacao As String)
            _ligacoes(bd) = ligacao
        End Sub

        Public Function GetConnectionString(bd As BdItem) As String
            Return _ligacoes(bd)
        End Function

        Public Function GetBdName(bd As BdItem) As String
            Return SqlServer.Servidor.NomeBd(GetConnectionString(bd))
        End Function

        Public Function Parameter(nome As String, valor As Object) As SqlParameter
            Return New SqlParameter(nome, If(valor, DBNull.Value))
        End Function

        Public Function Q(bd As BdItem, sql As String, ParamArray parametros() As SqlParameter) As DataTable
            Return Q(GetConnectionString(bd), sql, parametros)
        End Function

        Public Function Q(ligacao As String, sql As String, ParamArray parametros() As SqlParameter) As DataTable
            Using conn = SqlServer.Servidor.Abrir(ligacao)
                Return SqlServer.Servidor.Consultar(conn, sql, parametros)
            End Using
        End Function

        Public Function Q(bd As BdItem, sql As String, parametros As IEnumerable(Of SqlParameter), timeout As Integer) As DataTable
            Return Q(GetConnectionString(bd), sql, If(parametros, EmptyParam).ToArray())
        End Function

        Public Function X(bd As BdItem, sql As String, ParamArray parametros() As SqlParameter) As Integer
            Return X(GetConnectionString(bd), sql, parametros)
        End Function

        Public Function X(bd As BdItem, sql As String, timeout As Integer, Optional parametros As IEnumerable(Of SqlParameter) = Nothing) As Integer
            Return X(GetConnectionString(bd), sql, If(parametros, EmptyParam).ToArray())
        End Function

        Public Function X(ligacao As String, sql As String, ParamArray parametros() As SqlParameter) As Integer
            Using conn = SqlServer.Servidor.Abrir(ligacao)
                Using tr = conn.BeginTransaction()
                    Dim n = SqlServer.Servidor.Executar(conn, sql, parametros, tr)
                    tr.Commit()
                    Return n
                End Using
            End Using
        End Function

        Public Function X_NoTrans(bd As BdItem, sql As String, timeout As Integer) As Integer
            Using conn = SqlServer.Servidor.Abrir(GetConnectionString(bd))
                Return SqlServer.Servidor.Executar(conn, sql, Nothing)
            End Using
        End Function

    End Module

End Namespace
