' Stand-in for the framework's school-year service: the years and their three periods in table D_AnoLectivo.
Imports GalmelioMais.Core
Imports GalmelioMais.Core.Shared
Imports GalmelioMais.Core.Extensions.Data

Namespace GalmelioServices.EnsinoBasico

    Public Class AnoLectivoService

        ''' <summary>
        ''' The year (e.g. 2024 for 2024/25) of the row whose Activo holds that value; 0 when none.
        ''' </summary>
        Public Function GetAnoLectivoActivo(activo As Integer) As Integer
            Return SQL.Q(BdItem.Ident, "select Ano from D_AnoLectivo where Activo = @activo", SQL.Parameter("@activo", activo)).FirstCell(0)
        End Function

        ''' <summary>
        ''' The first and last day of period 1, 2 or 3 of that year. Every caller passes False as
        ''' the last argument, and the dates are the same either way.
        ''' </summary>
        Public Function DaDatasPeriodoAnoLectivo(periodo As Integer, ano As Integer, semestre As Boolean) As List(Of Date)
            Using dt = SQL.Q(BdItem.Ident, String.Format("select P{0}DataInicio, P{0}DataFim from D_AnoLectivo where Ano = @ano", periodo), SQL.Parameter("@ano", ano))
                Return dt.Rows.Cast(Of DataRow).SelectMany(Function(r) {CDate(r(0)), CDate(r(1))}).ToList()
            End Using
        End Function

    End Class

End Namespace
