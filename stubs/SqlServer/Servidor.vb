' Stand-in for SQL Server: one SQLite file serves every database; the T-SQL the tasks send is rewritten for SQLite.
Namespace SqlServer

    ''' <summary>
    ''' Only CONVERT, TOP, ISNULL, dbo prefixes, 'yyyymmdd' literals and a few statement shapes are
    ''' rewritten, so other T-SQL reaches SQLite unchanged and can fail or mean something else
    ''' there, unlike on SQL Server.
    ''' </summary>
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
            sql = Regex.Replace(sql, "\b[\w-]+\.dbo\.(\w+)", "$1", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "\bdbo\.(\w+)", "$1", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "'(\d{4})(0[1-9]|1[0-2])(0[1-9]|[12]\d|3[01])'", "'$1-$2-$3 00:00:00'")
            ' CONVERT always becomes a cast to text here, whatever target type or style it names,
            ' unlike SQL Server, which returns a value of the named type formatted by the style.
            sql = Regex.Replace(sql, "\bconvert\s*\(\s*\w+\s*(\(\s*\d+\s*\))?\s*,\s*([^,()]+?)\s*(,\s*\d+\s*)?\)", "cast($2 as text)", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "^\s*select\s+top\s*\(?\s*(\d+)\s*\)?\s(.*)$", "select $2 LIMIT $1", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            ' DELETE TOP (n) FROM t OUTPUT cols INTO target [WHERE w]: the first n rows (that match w) put their cols into target, then leave t.
            sql = Regex.Replace(sql, "^\s*delete\s+top\s*\(\s*(\d+)\s*\)\s*from\s+(\w+)\s+output\s+(.+?)\s+into\s+(\w+)\s*(where\s+.+?)?\s*$",
                                Function(m) String.Format("insert into {3} select {2} from {1} where rowid in (select rowid from {1} {4} order by rowid limit {0}); delete from {1} where rowid in (select rowid from {1} {4} order by rowid limit {0})",
                                                          m.Groups(1).Value, m.Groups(2).Value, Regex.Replace(m.Groups(3).Value, "\bdeleted\.", "", RegexOptions.IgnoreCase), m.Groups(4).Value, m.Groups(5).Value), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            sql = Regex.Replace(sql, "^\s*delete\s+(?!from\b)(\w+)\s+where\b", "delete from $1 where", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "^\s*select\s+(.+?)\s+into\s+(\w+)\s+from\b", "create table $2 as select $1 from", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            sql = Regex.Replace(sql, "\b(\d+)(and|or)\b", "$1 $2", RegexOptions.IgnoreCase)
            ' update T set … from A join … join T alias on c where w: T is the target, so it leaves the joins.
            sql = Regex.Replace(sql, "^\s*update\s+(\w+)\s+set\s+(.+?)\s+from\s+(.+?)\s+join\s+\1\s+(\w+)\s+on\s+(.+?)\s+where\s+(.+)$", "update $1 as $4 set $2 from $3 where ($5) and $6", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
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
            If Regex.IsMatch(sql, "^\s*declare\s", RegexOptions.IgnoreCase) Then Return Lote(conn, sql, transacao)
            Using cmd = Comando(conn, sql, parametros, transacao)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Private Class Passo
            Public Tipo, Variavel As String
            Public Comando As SqliteCommand
        End Class

        ''' <summary>
        ''' A batch of declare @v, select @v = …, set @v (+)= …, while (cond) begin … end and other statements,
        ''' run statement by statement with the variables bound as parameters; each statement is prepared once.
        ''' </summary>
        Private Function Lote(conn As SqliteConnection, sql As String, transacao As SqliteTransaction) As Integer
            If transacao Is Nothing Then
                Using tr = conn.BeginTransaction()
                    Dim total = Lote(conn, sql, tr)
                    tr.Commit()
                    Return total
                End Using
            End If
            Dim variaveis As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            Dim passos As New List(Of Passo)
            For Each texto In sql.Split(";"c)
                Dim m = Regex.Match(texto, "^\s*while\s*\((.*)\)\s*begin\b(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                If m.Success Then
                    passos.Add(New Passo With {.Tipo = "while", .Comando = Comando(conn, "select " & m.Groups(1).Value, Nothing, transacao)})
                    texto = m.Groups(2).Value
                End If
                Dim d = Regex.Match(texto, "^\s*declare\s+(@\w+)", RegexOptions.IgnoreCase)
                Dim a = Regex.Match(texto, "^\s*(?:select|set)\s+(@\w+)\s*(\+?)=(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                If d.Success Then
                    variaveis(d.Groups(1).Value) = DBNull.Value
                ElseIf Regex.IsMatch(texto, "^\s*end\s*$", RegexOptions.IgnoreCase) Then
                    passos.Add(New Passo With {.Tipo = "end"})
                ElseIf a.Success Then
                    passos.Add(New Passo With {.Variavel = a.Groups(1).Value, .Comando = Comando(conn, "select " & If(a.Groups(2).Value = "+", a.Groups(1).Value & " + ", "") & a.Groups(3).Value, Nothing, transacao)})
                ElseIf texto.Trim() <> "" Then
                    passos.Add(New Passo With {.Comando = Comando(conn, texto, Nothing, transacao)})
                End If
            Next
            For Each p In passos.Where(Function(x) x.Comando IsNot Nothing)
                For Each v In Regex.Matches(p.Comando.CommandText, "@\w+").Cast(Of Match)().Select(Function(x) x.Value).Distinct()
                    p.Comando.Parameters.Add(New SqliteParameter(v))
                Next
            Next
            Dim i = 0, n = 0
            While i < passos.Count
                Dim p = passos(i)
                If p.Comando IsNot Nothing Then
                    For Each parametro As SqliteParameter In p.Comando.Parameters
                        parametro.Value = variaveis(parametro.ParameterName)
                    Next
                End If
                If p.Tipo = "while" AndAlso Not Equals(p.Comando.ExecuteScalar(), 1L) Then
                    i = passos.FindIndex(i, Function(x) x.Tipo = "end")
                ElseIf p.Tipo = "end" Then
                    i = passos.FindLastIndex(i, Function(x) x.Tipo = "while") - 1
                ElseIf p.Variavel IsNot Nothing Then
                    variaveis(p.Variavel) = If(p.Comando.ExecuteScalar(), variaveis(p.Variavel))
                ElseIf p.Tipo Is Nothing Then
                    n += p.Comando.ExecuteNonQuery()
                End If
                i += 1
            End While
            passos.ForEach(Sub(x) x.Comando?.Dispose())
            Return n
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
                        ' SQL Server reports an ambiguous column when two tables joined so far
                        ' both hold it, while here the first table in the statement that holds it
                        ' is used.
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
                ' Returns text to whole seconds, unlike SQL Server's GETDATE, which returns a
                ' datetime value with fractions of a second.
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
                ' Anything Double parses with invariant culture counts as numeric, so this can
                ' differ from SQL Server's ISNUMERIC, which also returns 1 for some strings Double
                ' rejects, such as a lone currency symbol.
                Return If(Double.TryParse(Convert.ToString(args(0), Globalization.CultureInfo.InvariantCulture).Trim(), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, Nothing), 1, 0)
            End Function
        End Class

    End Module

End Namespace
