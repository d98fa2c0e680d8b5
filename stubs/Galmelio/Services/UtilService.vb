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

    End Class

End Namespace
