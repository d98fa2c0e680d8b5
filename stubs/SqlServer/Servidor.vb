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
            sql = Regex.Replace(sql, "[\w-]+\.dbo\.(\w+)", "$1", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "\bdbo\.(\w+)", "$1", RegexOptions.IgnoreCase)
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
            Dim texto = Traduzir(sql)
            If Regex.IsMatch(texto, "\bjoin\b", RegexOptions.IgnoreCase) Then texto = QualificarJoins(conn, texto)
            Dim cmd As New SqliteCommand(texto, conn, transacao)
            If parametros IsNot Nothing Then
                For Each p In parametros
                    cmd.Parameters.Add(New SqliteParameter(p.ParameterName, Valor(p.Value)))
                Next
            End If
            Return cmd
        End Function

        ''' <summary>
        ''' SQL Server looks for an unqualified column of a JOIN's ON clause only in the tables joined so far,
        ''' SQLite in every table of the statement: a column that several of them hold gets the first one's name.
        ''' </summary>
        Private Function QualificarJoins(conn As SqliteConnection, sql As String) As String
            Dim tabelas As New List(Of KeyValuePair(Of String, HashSet(Of String)))
            For Each m As Match In Regex.Matches(sql, "\b(?:from|join)\s+(\w+)(?:\s+(?:as\s+)?(?!(?:on|join|where|inner|left|right|group|order|union)\b)(\w+))?", RegexOptions.IgnoreCase)
                Dim colunas As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                Using cmd As New SqliteCommand("PRAGMA table_info(" & m.Groups(1).Value & ")", conn)
                    Using reader = cmd.ExecuteReader()
                        While reader.Read()
                            colunas.Add(reader.GetString(1))
                        End While
                    End Using
                End Using
                tabelas.Add(New KeyValuePair(Of String, HashSet(Of String))(If(m.Groups(2).Success, m.Groups(2).Value, m.Groups(1).Value), colunas))
            Next
            Return Regex.Replace(sql, "\bon\s+.*?(?=\b(?:inner|left|right|join|where|group|order|union)\b|\)|$)",
                Function(clausula) Regex.Replace(clausula.Value, "(?<![.@\w'])([A-Za-z_]\w*)(?![.(\w])",
                    Function(coluna)
                        Dim donos = tabelas.Where(Function(t) t.Value.Contains(coluna.Value)).ToList()
                        Return If(donos.Count > 1, donos(0).Key & "." & coluna.Value, coluna.Value)
                    End Function), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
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
