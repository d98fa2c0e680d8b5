' Stand-in for the data-access layer's school-year grid record (C_AnoLectivoGrelha): its column names.
Namespace GalmelioDal.DALIDENT

    Public Class AnoLectivoGrelha
        Public Class Columns
            Public Const Pk_AnoLectivoGrelha As String = "PK_AnoLectivoGrelha"
        End Class
    End Class

End Namespace
