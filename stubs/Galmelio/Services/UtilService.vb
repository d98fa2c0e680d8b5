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
        ''' "coluna BETWEEN @inicio AND @termo", for the two parameters named.
        ''' </summary>
        Public Function SQLIsBetweenParam(coluna As String, inicio As String, termo As String) As String
            Return coluna & " BETWEEN @" & inicio & " AND @" & termo
        End Function

        ''' <summary>
        ''' "coluna >= 'yyyyMMdd'", from that day on.
        ''' </summary>
        Public Function SQLDateGreaterOrEqual(coluna As String, dia As Date) As String
            Return coluna & " >= '" & dia.ToString("yyyyMMdd") & "'"
        End Function

        ''' <summary>
        ''' "(v1, v2, ...)", each value between the given quotes.
        ''' </summary>
        Public Shared Function BuildIN(Of T)(valores As IEnumerable(Of T), aspas As String) As String
            Return "(" & String.Join(", ", valores.Select(Function(v) aspas & Convert.ToString(v, Globalization.CultureInfo.InvariantCulture) & aspas)) & ")"
        End Function

    End Class

End Namespace
