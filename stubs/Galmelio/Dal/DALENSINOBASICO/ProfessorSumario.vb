' Stand-in for the data-access layer's teacher summary record (P_ProfessorSumario): its column names.
Namespace GalmelioDal.DALENSINOBASICO

    Public Class ProfessorSumario
        Public Class Columns
            Public Const Pk_ProfessorSumario As String = "PK_ProfessorSumario"
        End Class
    End Class

End Namespace
