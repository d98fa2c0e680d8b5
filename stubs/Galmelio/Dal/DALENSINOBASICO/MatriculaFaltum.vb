' Stand-in for the data-access layer's absence record (M_MatriculaFalta): its column names.
Namespace GalmelioDal.DALENSINOBASICO

    Public Class MatriculaFaltum
        Public Class Columns
            Public Const Pk_MatriculaFalta As String = "PK_MatriculaFalta"
        End Class
    End Class

End Namespace
