' Stand-in for the data-access layer's school-year lesson period record (C_AnoLectivoTempoLectivo): its column names.
Namespace GalmelioDal.DALIDENT

    Public Class AnoLectivoTempoLectivo
        Public Class Columns
            Public Const Pk_AnoLectivoTempoLectivo As String = "PK_AnoLectivoTempoLectivo"
            Public Const HoraInicio As String = "HoraInicio"
            Public Const HoraTermo As String = "HoraTermo"
        End Class
    End Class

End Namespace
