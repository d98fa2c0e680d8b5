' Stand-in for the framework's school-year service: the active year of table I_AnoLectivo (Ident database).
Imports GalmelioMais.Core
Imports GalmelioMais.Core.Shared
Imports GalmelioMais.Core.Extensions.Data

Namespace GalmelioServices.EnsinoBasico

    Public Class AnoLectivoService

        ''' <summary>
        ''' The Ano of the year whose Activo column holds that value (the tasks pass 1), or 0 when none does.
        ''' </summary>
        Public Function GetAnoLectivoActivo(activo As Integer) As Integer
            Return SQL.Q(BdItem.Ident, "select Ano from I_AnoLectivo where Activo = @activo", SQL.Parameter("@activo", activo)).FirstCell(0)
        End Function

    End Class

End Namespace
