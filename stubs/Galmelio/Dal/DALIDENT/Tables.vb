' Stand-in for the data-access layer's table names (Ident database).
Namespace GalmelioDal.DALIDENT

    Public Class Tables
        Public Const AnoLectivoGrelha As String = "C_AnoLectivoGrelha"
        Public Const AnoLectivoTempoLectivo As String = "C_AnoLectivoTempoLectivo"
        Public Const Horario As String = "H_Horario"
    End Class

End Namespace
