' Stand-in for SubSonic 2's query builder (not served): SELECT and DELETE with joins, conditions and order; values go as parameters.
<Assembly: Runtime.CompilerServices.InternalsVisibleTo("GalmelioServices")>

Namespace SubSonic

    ''' <summary>
    ''' Only In is defined, unlike SubSonic's Comparison, which also has Equals, NotEquals, Like,
    ''' GreaterThan and other comparisons.
    ''' </summary>
    Public Enum Comparison
        [In]
    End Enum

    ''' <summary>
    ''' Only Min is defined, unlike SubSonic's AggregateFunction, which also has Count, Sum, Avg and
    ''' Max.
    ''' </summary>
    Public Enum AggregateFunction
        Min
    End Enum

    Public Class Aggregate

        Private ReadOnly _coluna As String
        Private ReadOnly _funcao As AggregateFunction

        Public Sub New(columnName As String, aggregateFunction As AggregateFunction)
            _coluna = columnName
            _funcao = aggregateFunction
        End Sub

        Public Overrides Function ToString() As String
            Return _funcao.ToString().ToUpper() & "(" & _coluna & ")"
        End Function

    End Class

    Public Class SqlQuery

        Private ReadOnly _provider As DataProvider
        Private ReadOnly _colunas As String()
        Private ReadOnly _apagar As Boolean
        Private _tabela As String
        Private ReadOnly _joins As New List(Of String)
        Private ReadOnly _condicoes As New List(Of String)
        Private ReadOnly _ordem As New List(Of String)
        Private ReadOnly _parametros As New List(Of SqlClient.SqlParameter)

        Friend Sub New(provider As DataProvider, colunas As String(), Optional apagar As Boolean = False)
            _provider = provider
            _colunas = colunas
            _apagar = apagar
        End Sub

        Public Function From(table As TableSchema.Table) As SqlQuery
            Return From(table.Name)
        End Function

        Public Function From(tableName As String) As SqlQuery
            _tabela = tableName
            Return Me
        End Function

        ''' <summary>
        ''' Joins the first column's table on the two columns.
        ''' </summary>
        Public Function InnerJoin(fromColumn As TableSchema.TableColumn, toColumn As TableSchema.TableColumn) As SqlQuery
            _joins.Add(" INNER JOIN " & fromColumn.Table.Name & " ON " & fromColumn.Nome & " = " & toColumn.Nome)
            Return Me
        End Function

        Public Function LeftOuterJoin(fromColumn As TableSchema.TableColumn, toColumn As TableSchema.TableColumn) As SqlQuery
            _joins.Add(" LEFT OUTER JOIN " & fromColumn.Table.Name & " ON " & fromColumn.Nome & " = " & toColumn.Nome)
            Return Me
        End Function

        Public Function Where(columnName As String) As Constraint
            Return New Constraint(Me, columnName)
        End Function

        Public Function [And](columnName As String) As Constraint
            Return New Constraint(Me, columnName)
        End Function

        Friend Function Condicao(coluna As String, operador As String, valores As IEnumerable(Of Object)) As SqlQuery
            Dim nomes As New List(Of String)
            For Each v In valores
                nomes.Add("@p" & _parametros.Count)
                _parametros.Add(New SqlClient.SqlParameter(nomes.Last(), v))
            Next
            _condicoes.Add(coluna & operador & If(operador = " IN ", "(" & String.Join(", ", nomes) & ")", nomes(0)))
            Return Me
        End Function

        Public Function OrderAsc(ParamArray columns() As String) As SqlQuery
            _ordem.AddRange(columns)
            Return Me
        End Function

        Public Function OrderDesc(ParamArray columns() As String) As SqlQuery
            _ordem.AddRange(columns.Select(Function(c) c & " DESC"))
            Return Me
        End Function

        Public Function BuildSqlStatement() As String
            Dim sql = If(_apagar, "DELETE FROM " & _tabela, "SELECT " & If(_colunas.Length = 0, "*", String.Join(", ", _colunas)) & " FROM " & _tabela & String.Concat(_joins))
            If _condicoes.Count > 0 Then sql &= " WHERE " & String.Join(" AND ", _condicoes)
            If _ordem.Count > 0 Then sql &= " ORDER BY " & String.Join(", ", _ordem)
            Return sql
        End Function

        Public Function ExecuteDataSet() As DataSet
            Dim ds As New DataSet
            ds.Tables.Add(_provider.Consultar(BuildSqlStatement(), _parametros))
            Return ds
        End Function

        Public Function Execute() As Integer
            Return _provider.Executar(BuildSqlStatement(), _parametros)
        End Function

        ''' <summary>
        ''' One T a row; each column goes to the property of the same name.
        ''' </summary>
        Public Function ExecuteTypedList(Of T As New)() As List(Of T)
            Dim lista As New List(Of T)
            For Each row As DataRow In ExecuteDataSet().Tables(0).Rows
                Dim item As New T
                For Each c As DataColumn In row.Table.Columns
                    Dim p = GetType(T).GetProperty(c.ColumnName, Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.IgnoreCase)
                    If p IsNot Nothing AndAlso Not IsDBNull(row(c)) Then p.SetValue(item, Converter(row(c), p.PropertyType))
                Next
                lista.Add(item)
            Next
            Return lista
        End Function

        Public Function ExecuteAsCollection(Of TList As New)() As TList
            Dim lista As New TList
            DirectCast(CObj(lista), ICarregavel).Carregar(ExecuteDataSet().Tables(0))
            Return lista
        End Function

        Friend Shared Function Converter(valor As Object, tipo As Type) As Object
            If valor Is Nothing OrElse IsDBNull(valor) Then Return Nothing
            Return Microsoft.VisualBasic.CompilerServices.Conversions.ChangeType(valor, If(Nullable.GetUnderlyingType(tipo), tipo))
        End Function

    End Class

    Public Class Constraint

        Private ReadOnly _consulta As SqlQuery
        Private ReadOnly _coluna As String

        Friend Sub New(consulta As SqlQuery, coluna As String)
            _consulta = consulta
            _coluna = coluna
        End Sub

        Public Function IsEqualTo(value As Object) As SqlQuery
            Return _consulta.Condicao(_coluna, " = ", {value})
        End Function

        Public Function IsNotEqualTo(value As Object) As SqlQuery
            Return _consulta.Condicao(_coluna, " <> ", {value})
        End Function

        ''' <summary>
        ''' The values may be given one by one, as an array or as a list.
        ''' </summary>
        Public Function [In](ParamArray values() As Object) As SqlQuery
            Dim todos As New List(Of Object)
            For Each v In values
                If TypeOf v Is Collections.IEnumerable AndAlso Not TypeOf v Is String Then todos.AddRange(CType(v, Collections.IEnumerable).Cast(Of Object)()) Else todos.Add(v)
            Next
            Return _consulta.Condicao(_coluna, " IN ", todos)
        End Function

    End Class

End Namespace
