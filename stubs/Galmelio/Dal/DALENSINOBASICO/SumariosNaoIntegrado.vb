' Stand-in for the data-access layer's unintegrated summary record (P_SumariosNaoIntegrados): its column names.
Namespace GalmelioDal.DALENSINOBASICO

    Public Class SumariosNaoIntegrado
        Public Class Columns
            Public Const Pk_SumarioNaoIntegrado As String = "PK_SumarioNaoIntegrado"
        End Class
    End Class

End Namespace
