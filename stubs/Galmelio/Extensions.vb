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

    End Module

End Namespace

Namespace GalmelioMais.Core.Extensions

    Public Module Formatacao

        <Extension>
        Public Function FormatWith(texto As String, ParamArray args() As Object) As String
            Return String.Format(texto, args)
        End Function

        ''' <summary>
        ''' The date as yyyy-MM-dd text, which CDate reads back.
        ''' </summary>
        <Extension>
        Public Function To_yyyymmdd_ZeroPadded(data As Date) As String
            Return data.ToString("yyyy-MM-dd")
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

        ''' <summary>
        ''' The text with each quote doubled, to go inside an SQL literal.
        ''' </summary>
        <Extension>
        Public Function EscapeToSql(texto As String) As String
            Return If(texto, "").Replace("'", "''")
        End Function

    End Module

End Namespace

' Issue 5: timetables and support absences.
Namespace GalmelioMais.Core.Extensions

    Public Module Datas

        ''' <summary>
        ''' The day as SQL Server reads it in any language: "yyyyMMdd".
        ''' </summary>
        <Extension>
        Public Function ToSqlDate(dia As Date) As String
            Return dia.ToString("yyyyMMdd")
        End Function

        <Extension>
        Public Function To_ddmmyyyy_ZeroPadded(dia As Date) As String
            Return dia.ToString("dd-MM-yyyy")
        End Function

    End Module

End Namespace

Namespace GalmelioMais.Core.Extensions.Data

    Public Module DataTablesDicionario

        ''' <summary>
        ''' One entry per row: the key column's value to the value column's value.
        ''' </summary>
        <Extension>
        Public Function ToDictionary(Of TChave, TValor)(dt As DataTable, chave As String, valor As String) As Dictionary(Of TChave, TValor)
            Return dt.Rows.Cast(Of DataRow).ToDictionary(Function(r) r.Try(Of TChave)(chave, Nothing), Function(r) r.Try(Of TValor)(valor, Nothing))
        End Function

    End Module

End Namespace
