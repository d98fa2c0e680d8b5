' Stand-in for the framework's general helpers: only those the tasks call.
Imports GalmelioMais.Core.Extensions
Namespace GalmelioServices.GLOBAL_

    Public Class UtilService

        ''' <summary>
        ''' The MD5 of the text's UTF-8 bytes, as lower-case hex.
        ''' </summary>
        Public Function ToMD5(texto As String) As String
            Using md5 = Security.Cryptography.MD5.Create()
                Return String.Concat(md5.ComputeHash(Text.Encoding.UTF8.GetBytes(texto)).Select(Function(b) b.ToString("x2")))
            End Using
        End Function

        ''' <summary>
        ''' The value as text, or "" when it is Nothing or null.
        ''' </summary>
        Public Function CString(valor As Object) As String
            If valor Is Nothing OrElse IsDBNull(valor) Then Return ""
            Return CStr(valor)
        End Function

        ''' <summary>
        ''' The value as a whole number, or 0 when it is empty or not a number.
        ''' </summary>
        Public Function CInteger(valor As Object) As Integer
            Return CInt(CDouble(valor))
        End Function

        ''' <summary>
        ''' The value as a number, read with either "," or "." as the decimal mark; 0 when it is empty or not a number.
        ''' </summary>
        Public Function CDouble(valor As Object) As Double
            Dim numero As Double
            Double.TryParse(CString(valor).Trim().Replace(",", "."), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, numero)
            Return numero
        End Function

        ''' <summary>
        ''' "coluna BETWEEN @inicio AND @termo", for the two parameters named.
        ''' </summary>
        Public Function SQLIsBetweenParam(coluna As String, inicio As String, termo As String) As String
            Return coluna & " BETWEEN @" & inicio & " AND @" & termo
        End Function

        ''' <summary>
        ''' "coluna >= 'yyyyMMdd'", from that day on.
        ''' </summary>
        Public Function SQLDateGreaterOrEqual(coluna As String, dia As Date) As String
            Return coluna & " >= '" & dia.ToSqlDate() & "'"
        End Function

        ''' <summary>
        ''' "(v1, v2, ...)", each value between the given quotes.
        ''' </summary>
        Public Shared Function BuildIN(Of T)(valores As IEnumerable(Of T), aspas As String) As String
            Return "(" & String.Join(", ", valores.Select(Function(v) aspas & Convert.ToString(v, Globalization.CultureInfo.InvariantCulture) & aspas)) & ")"
        End Function

        ''' <summary>
        ''' A time as "HH:mm" ("9:00" gives "09:00"); a blank one stays "", and what is no time stays as it is.
        ''' </summary>
        Public Function ListarHora(hora As String) As String
            Dim partes = If(hora, "").Trim().Split(":"c)
            Dim h, m As Integer
            If partes.Length = 2 AndAlso Integer.TryParse(partes(0), h) AndAlso Integer.TryParse(partes(1), m) Then Return String.Format("{0:00}:{1:00}", h, m)
            Return If(hora, "").Trim()
        End Function

        ''' <summary>
        ''' The items in lists of at most that many, in order.
        ''' </summary>
        Public Function GetSplittedList(Of T)(lista As IEnumerable(Of T), tamanho As Integer) As List(Of List(Of T))
            Dim partes As New List(Of List(Of T))
            For Each item In lista
                If partes.Count = 0 OrElse partes.Last().Count = tamanho Then partes.Add(New List(Of T))
                partes.Last().Add(item)
            Next
            Return partes
        End Function

        ''' <summary>
        ''' Copies every column the two tables share, the destination's key aside, from one record to the other.
        ''' </summary>
        Public Sub CopySubSonicTablesData(Of TFonte As {SubSonic.ActiveRecord(Of TFonte), New}, TDestino As {SubSonic.ActiveRecord(Of TDestino), New})(fonte As TFonte, destino As TDestino)
            Dim colunasFonte = SubSonic.ActiveRecord(Of TFonte).Tabela.Columns.Select(Function(c) c.ColumnName).ToList()
            For Each coluna In SubSonic.ActiveRecord(Of TDestino).Tabela.Columns.Skip(1)
                If colunasFonte.Contains(coluna.ColumnName) Then destino.SetColumnValue(coluna.ColumnName, fonte.GetColumnValue(Of Object)(coluna.ColumnName))
            Next
        End Sub

        ''' <summary>
        ''' SQL that is true when the date column falls on that day, whatever its time.
        ''' </summary>
        Public Function SQLDateEqual(coluna As String, dia As Date) As String
            Return "(" & coluna & " >= '" & dia.ToSqlDate() & "' AND " & coluna & " < '" & dia.AddDays(1).ToSqlDate() & "')"
        End Function

    End Class

End Namespace
