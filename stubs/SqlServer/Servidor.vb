' Stand-in for SQL Server: one SQLite file serves every database; the T-SQL the tasks send is rewritten for SQLite.
Namespace SqlServer

    Public Module Servidor

        Private _funcoesRegistadas As Boolean

        ''' <summary>
        ''' Opens the SQLite file named by "Data Source=" with the SQL Server functions the tasks call.
        ''' </summary>
        Public Function Abrir(ligacao As String) As SqliteConnection
            If Not _funcoesRegistadas Then
                SqliteFunction.RegisterFunction(GetType(FuncaoGetDate))
                SqliteFunction.RegisterFunction(GetType(FuncaoLen))
                SqliteFunction.RegisterFunction(GetType(FuncaoIsNumeric))
                _funcoesRegistadas = True
            End If
            Dim conn As New SqliteConnection(ligacao)
            conn.Open()
            Using cmd As New SqliteCommand("PRAGMA synchronous = OFF", conn)
                cmd.ExecuteNonQuery()
            End Using
            Return conn
        End Function

        ''' <summary>
        ''' The file name without extension, which the tasks use as the database name.
        ''' </summary>
        Public Function NomeBd(ligacao As String) As String
            Return IO.Path.GetFileNameWithoutExtension(New SqliteConnectionStringBuilder(ligacao).DataSource)
        End Function

        Public Function Traduzir(sql As String) As String
            sql = Regex.Replace(sql, "\bisnull\s*\(", "ifnull(", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "\b\w+\.dbo\.(\w+)", "$1", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "\bdbo\.(\w+)", "$1", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "^\s*select\s+(.*?)\s+into\s+(\w+)\s+from\b", "create table $2 as select $1 from", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            sql = Regex.Replace(sql, "'(\d{4})(0[1-9]|1[0-2])(0[1-9]|[12]\d|3[01])'", "'$1-$2-$3 00:00:00'")
            Return sql
        End Function

        Public Function Consultar(conn As SqliteConnection, sql As String, parametros As IEnumerable(Of SqlClient.SqlParameter), Optional transacao As SqliteTransaction = Nothing) As DataTable
            Using cmd = Comando(conn, sql, parametros, transacao)
                Using reader = cmd.ExecuteReader()
                    Dim dt As New DataTable
                    For i = 0 To reader.FieldCount - 1
                        dt.Columns.Add(If(dt.Columns.Contains(reader.GetName(i)), reader.GetName(i) & i, reader.GetName(i)), GetType(Object))
                    Next
                    While reader.Read()
                        Dim valores(reader.FieldCount - 1) As Object
                        reader.GetValues(valores)
                        dt.Rows.Add(valores)
                    End While
                    Return dt
                End Using
            End Using
        End Function

        Public Function Executar(conn As SqliteConnection, sql As String, parametros As IEnumerable(Of SqlClient.SqlParameter), Optional transacao As SqliteTransaction = Nothing) As Integer
            Using cmd = Comando(conn, sql, parametros, transacao)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Private Function Comando(conn As SqliteConnection, sql As String, parametros As IEnumerable(Of SqlClient.SqlParameter), transacao As SqliteTransaction) As SqliteCommand
            Dim cmd As New SqliteCommand(Traduzir(sql), conn, transacao)
            If parametros IsNot Nothing Then
                For Each p In parametros
                    cmd.Parameters.Add(New SqliteParameter(p.ParameterName, Valor(p.Value)))
                Next
            End If
            Return cmd
        End Function

        ''' <summary>
        ''' Dates are stored as "yyyy-MM-dd HH:mm:ss" text, so they compare as SQL Server compares them.
        ''' </summary>
        Public Function Valor(v As Object) As Object
            If TypeOf v Is Date Then Return CDate(v).ToString("yyyy-MM-dd HH:mm:ss")
            Return v
        End Function

        <SqliteFunction(Name:="getdate", Arguments:=0, FuncType:=FunctionType.Scalar)>
        Private Class FuncaoGetDate
            Inherits SqliteFunction
            Public Overrides Function Invoke(args() As Object) As Object
                Return Valor(Now)
            End Function
        End Class

        <SqliteFunction(Name:="len", Arguments:=1, FuncType:=FunctionType.Scalar)>
        Private Class FuncaoLen
            Inherits SqliteFunction
            Public Overrides Function Invoke(args() As Object) As Object
                If args(0) Is Nothing OrElse IsDBNull(args(0)) Then Return DBNull.Value
                Return Convert.ToString(args(0), Globalization.CultureInfo.InvariantCulture).TrimEnd(" "c).Length
            End Function
        End Class

        <SqliteFunction(Name:="isnumeric", Arguments:=1, FuncType:=FunctionType.Scalar)>
        Private Class FuncaoIsNumeric
            Inherits SqliteFunction
            Public Overrides Function Invoke(args() As Object) As Object
                If args(0) Is Nothing OrElse IsDBNull(args(0)) Then Return 0
                Return If(Double.TryParse(Convert.ToString(args(0), Globalization.CultureInfo.InvariantCulture).Trim(), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, Nothing), 1, 0)
            End Function
        End Class

    End Module

End Namespace
