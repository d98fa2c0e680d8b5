' Stand-in for the data-access layer's table names (Basico database).
Namespace GalmelioDal.DALENSINOBASICO

    Public Class Tables
        Public Const MatriculaFaltum As String = "M_MatriculaFalta"
        Public Const ProfessorSumario As String = "P_ProfessorSumario"
        Public Const SumariosNaoIntegrado As String = "P_SumariosNaoIntegrados"
        Public Const TempoLectivoTurma As String = "M_TempoLectivoTurma"
    End Class

End Namespace
