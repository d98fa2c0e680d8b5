' Stand-in for SubSonic 2's ActiveRecord and ActiveList (not served): one row of T's Schema table, and a list of them.
Namespace SubSonic

    Friend Interface ICarregavel
        Sub Carregar(dt As DataTable)
    End Interface

    Public MustInherit Class ActiveRecord(Of T As {ActiveRecord(Of T), New})

        Private ReadOnly _valores As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public ReadOnly Property IsNew As Boolean = True

        ''' <summary>
        ''' The Shared field Schema of T.
        ''' </summary>
        Friend Shared ReadOnly Property Tabela As TableSchema.Table
            Get
                Return CType(GetType(T).GetField("Schema").GetValue(Nothing), TableSchema.Table)
            End Get
        End Property

        Protected Sub LoadByKey(keyID As Object)
            LoadByParam(Tabela.Columns(0).ColumnName, keyID)
        End Sub

        ''' <summary>
        ''' Loads the first row whose column has the value; with none the record stays new.
        ''' </summary>
        Protected Sub LoadByParam(columnName As String, paramValue As Object)
            Dim dt = New SqlQuery(Tabela.Provider, {}).From(Tabela).Where(columnName).IsEqualTo(paramValue).ExecuteDataSet().Tables(0)
            If dt.Rows.Count > 0 Then Carregar(dt.Rows(0))
        End Sub

        Friend Sub Carregar(row As DataRow)
            For Each c As DataColumn In row.Table.Columns
                _valores(c.ColumnName) = row(c)
            Next
            _IsNew = False
        End Sub

        Protected Friend Function GetColumnValue(Of TValor)(columnName As String) As TValor
            Dim v As Object = Nothing
            _valores.TryGetValue(columnName, v)
            If v Is Nothing OrElse IsDBNull(v) Then Return Nothing
            Return DirectCast(SqlQuery.Converter(v, GetType(TValor)), TValor)
        End Function

        Protected Friend Sub SetColumnValue(columnName As String, value As Object)
            _valores(columnName) = value
        End Sub

        ''' <summary>
        ''' Inserts a new record (its key comes back from the database) or updates a loaded one,
        ''' stamping the audit columns the table has with the user and the time.
        ''' </summary>
        Public Sub Save(userName As String)
            Dim colunas = Tabela.Columns.Select(Function(c) c.ColumnName).ToList()
            Dim chave = colunas(0)
            If IsNew AndAlso colunas.Contains("CreatedOn") Then _valores("CreatedOn") = Now : _valores("CreatedBy") = userName
            If colunas.Contains("ModifiedOn") Then _valores("ModifiedOn") = Now : _valores("ModifiedBy") = userName
            Dim nomes = colunas.Skip(1).Where(Function(c) _valores.ContainsKey(c)).ToList()
            Dim parametros = nomes.Select(Function(c, i) New SqlClient.SqlParameter("@p" & i, _valores(c))).ToList()
            If IsNew Then
                Dim dt = Tabela.Provider.Consultar("INSERT INTO " & Tabela.Name & " (" & String.Join(", ", nomes) & ") VALUES (" & String.Join(", ", parametros.Select(Function(p) p.ParameterName)) & ") RETURNING " & chave, parametros)
                _valores(chave) = dt.Rows(0)(0)
                _IsNew = False
            Else
                parametros.Add(New SqlClient.SqlParameter("@chave", _valores(chave)))
                Tabela.Provider.Executar("UPDATE " & Tabela.Name & " SET " & String.Join(", ", nomes.Select(Function(c, i) c & " = @p" & i)) & " WHERE " & chave & " = @chave", parametros)
            End If
        End Sub

    End Class

    Public MustInherit Class ActiveList(Of T As {ActiveRecord(Of T), New}, TList As {ActiveList(Of T, TList), New})
        Inherits List(Of T)
        Implements ICarregavel

        Private ReadOnly _consulta As New SqlQuery(ActiveRecord(Of T).Tabela.Provider, {})

        Public Function Where(columnName As String, value As Object) As TList
            _consulta.Where(columnName).IsEqualTo(value)
            Return DirectCast(Me, TList)
        End Function

        ''' <summary>
        ''' Comparison.In is the only comparison: the column's value is one of the values.
        ''' </summary>
        Public Function Where(columnName As String, comparison As Comparison, value As Object) As TList
            _consulta.Where(columnName).In(value)
            Return DirectCast(Me, TList)
        End Function

        Public Function Load() As TList
            Carregar(_consulta.From(ActiveRecord(Of T).Tabela).ExecuteDataSet().Tables(0))
            Return DirectCast(Me, TList)
        End Function

        Private Sub Carregar(dt As DataTable) Implements ICarregavel.Carregar
            For Each row As DataRow In dt.Rows
                Dim registo As New T
                registo.Carregar(row)
                Add(registo)
            Next
        End Sub

    End Class

End Namespace
