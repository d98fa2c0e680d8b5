' Stand-in for the framework's extension methods: only those the tasks call.
Imports Microsoft.VisualBasic.CompilerServices

Namespace GalmelioMais.Core.Extensions.Data

    Public Module DataRows

        ''' <summary>
        ''' The column's value as text, or "" when it is missing or null.
        ''' </summary>
        <Extension>
        Public Function [Try](row As DataRow, coluna As String) As String
            Return [Try](row, coluna, "")
        End Function

        ''' <summary>
        ''' The column's value converted to the default's type, or the default when it is missing,
        ''' null or can't be converted.
        ''' </summary>
        <Extension>
        Public Function [Try](Of T)(row As DataRow, coluna As String, valorPorDefeito As T) As T
            If row Is Nothing OrElse Not row.Table.Columns.Contains(coluna) Then Return valorPorDefeito
            Dim valor = row(coluna)
            If valor Is Nothing OrElse IsDBNull(valor) Then Return valorPorDefeito
            If GetType(T) Is GetType(Object) Then Return valor
            Try
                Return CType(Conversions.ChangeType(valor, GetType(T)), T)
            Catch
                Return valorPorDefeito
            End Try
        End Function

    End Module

    Public Module DataTables

        <Extension>
        Public Function FirstCell(Of T)(dt As DataTable, valorPorDefeito As T) As T
            If dt.Rows.Count = 0 OrElse dt.Columns.Count = 0 Then Return valorPorDefeito
            Return dt.Rows(0).Try(dt.Columns(0).ColumnName, valorPorDefeito)
        End Function

        ''' <summary>
        ''' The distinct non-null values of one column, as integers, in the order they first appear.
        ''' </summary>
        <Extension>
        Public Function Distinct(dt As DataTable, coluna As String) As List(Of Integer)
            Return dt.Rows.Cast(Of DataRow)().Where(Function(r) Not IsDBNull(r(coluna))).Select(Function(r) CInt(r(coluna))).Distinct().ToList()
        End Function

        ''' <summary>
        ''' The distinct non-null values of the first column, converted to T, in the order they first appear.
        ''' </summary>
        <Extension>
        Public Function Distinct(Of T)(dt As DataTable) As List(Of T)
            Return dt.Rows.Cast(Of DataRow)().Where(Function(r) Not IsDBNull(r(0))).Select(Function(r) CType(Conversions.ChangeType(r(0), GetType(T)), T)).Distinct().ToList()
        End Function

        <Extension>
        Public Function ColumnNames(dt As DataTable) As List(Of String)
            Return dt.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName).ToList()
        End Function

        ''' <summary>
        ''' One T per row, each property filled from the column of the same name (any case).
        ''' </summary>
        <Extension>
        Public Function ToTypedList(Of T As New)(dt As DataTable) As List(Of T)
            Dim lista As New List(Of T)
            For Each row As DataRow In dt.Rows
                Dim item As New T
                For Each p In GetType(T).GetProperties().Where(Function(x) x.CanWrite AndAlso dt.Columns.Contains(x.Name))
                    If Not IsDBNull(row(p.Name)) Then p.SetValue(item, Conversions.ChangeType(row(p.Name), p.PropertyType))
                Next
                lista.Add(item)
            Next
            Return lista
        End Function

        ''' <summary>
        ''' One entry per row: the key column's value to the value column's value.
        ''' </summary>
        <Extension>
        Public Function ToDictionary(Of TChave, TValor)(dt As DataTable, colunaChave As String, colunaValor As String) As Dictionary(Of TChave, TValor)
            Dim dicionario As New Dictionary(Of TChave, TValor)
            For Each r As DataRow In dt.Rows
                dicionario(CType(Conversions.ChangeType(r(colunaChave), GetType(TChave)), TChave)) = CType(Conversions.ChangeType(r(colunaValor), GetType(TValor)), TValor)
            Next
            Return dicionario
        End Function

    End Module

End Namespace

Namespace GalmelioMais.Core.Extensions

    Public Module Strings

        ''' <summary>
        ''' String.Format with the text as the format.
        ''' </summary>
        <Extension>
        Public Function FormatWith(texto As String, ParamArray args() As Object) As String
            Return String.Format(texto, args)
        End Function

        ''' <summary>
        ''' The text with each quote doubled, to go inside an SQL literal.
        ''' </summary>
        <Extension>
        Public Function EscapeToSql(texto As String) As String
            Return If(texto, "").Replace("'", "''")
        End Function

        ''' <summary>
        ''' The table as an HTML table with that border: a header row of column names, then one row per data row.
        ''' </summary>
        <Extension>
        Public Function ToHTML(dt As DataTable, border As Integer) As String
            Dim html As New Text.StringBuilder("<table border=""" & border & """><tr>")
            For Each c As DataColumn In dt.Columns
                html.Append("<th>" & Net.WebUtility.HtmlEncode(c.ColumnName) & "</th>")
            Next
            html.Append("</tr>")
            For Each r As DataRow In dt.Rows
                html.Append("<tr>" & String.Concat(r.ItemArray.Select(Function(v) "<td>" & Net.WebUtility.HtmlEncode(Convert.ToString(v)) & "</td>")) & "</tr>")
            Next
            Return html.Append("</table>").ToString()
        End Function

    End Module

    Public Module Datas

        ''' <summary>
        ''' The date as a 'yyyyMMdd' literal, which SQL Server reads the same in every language.
        ''' </summary>
        <Extension>
        Public Function ToSqlDate(data As Date) As String
            Return data.ToString("yyyyMMdd")
        End Function

        ''' <summary>
        ''' The date as yyyy-MM-dd text, which CDate reads back.
        ''' </summary>
        <Extension>
        Public Function To_yyyymmdd_ZeroPadded(data As Date) As String
            Return data.ToString("yyyy-MM-dd")
        End Function

        <Extension>
        Public Function To_ddmmyyyy_ZeroPadded(dia As Date) As String
            Return dia.ToString("dd-MM-yyyy")
        End Function

        ''' <summary>
        ''' The date and time as dd/MM/yyyy HH:mm:ss.
        ''' </summary>
        <Extension>
        Public Function To_ddmmyyyyhhmmss(data As Date) As String
            Return data.ToString("dd\/MM\/yyyy HH:mm:ss")
        End Function

    End Module

    Public Module Objectos

        <Extension>
        Public Function [Implements](tipo As Type, interfaceType As Type) As Boolean
            Return tipo.GetInterfaces().Contains(interfaceType)
        End Function

        <Extension>
        Public Sub TryDispose(Of T)(obj As T)
            If TypeOf obj Is IDisposable Then DirectCast(obj, IDisposable).Dispose()
        End Sub

        ''' <summary>
        ''' The value's Description attribute, or its name when it has none.
        ''' </summary>
        <Extension>
        Public Function GetDescription(valor As [Enum]) As String
            Dim atributo = valor.GetType().GetField(valor.ToString()).GetCustomAttributes(GetType(ComponentModel.DescriptionAttribute), False).Cast(Of ComponentModel.DescriptionAttribute).FirstOrDefault()
            Return If(atributo Is Nothing, valor.ToString(), atributo.Description)
        End Function

    End Module

End Namespace

Namespace GalmelioMais.Core.Extensions.Collections

    Public Module Dicionarios

        <Extension>
        Public Function [Try](Of TChave, TValor)(dicionario As IDictionary(Of TChave, TValor), chave As TChave, valorPorDefeito As TValor) As TValor
            Dim valor As TValor = Nothing
            Return If(dicionario.TryGetValue(chave, valor), valor, valorPorDefeito)
        End Function

    End Module

End Namespace
