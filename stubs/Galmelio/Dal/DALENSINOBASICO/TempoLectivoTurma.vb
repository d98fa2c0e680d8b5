' Stand-in for the data-access layer's class lesson period record (M_TempoLectivoTurma): its column names.
Namespace GalmelioDal.DALENSINOBASICO

    Public Class TempoLectivoTurma
        Public Class Columns
            Public Const Pk_TempoLectivoTurma As String = "PK_TempoLectivoTurma"
        End Class
    End Class

End Namespace
