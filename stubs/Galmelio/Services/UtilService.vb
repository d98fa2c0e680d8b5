' Stand-in for the framework's general helpers: only those the tasks call.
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
        ''' The values as an SQL IN list, "(1, 2, 3)", each one between the given quotes.
        ''' </summary>
        Public Function BuildIN(Of T)(valores As IEnumerable(Of T), aspas As String) As String
            Return "(" & String.Join(", ", valores.Select(Function(v) aspas & CString(v) & aspas)) & ")"
        End Function

    End Class

End Namespace
