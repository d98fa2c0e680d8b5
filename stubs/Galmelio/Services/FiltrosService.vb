' Plain stand-in for the framework's filter-window data: the classes of each school year, logged in D_Log under the caller's name.
Imports GalmelioMais.Core
Imports GalmelioMais.Core.Shared
Imports GalmelioServices.EnsinoBasico
Imports ServiceStack

Namespace GalmelioServices.GLOBAL_.Filtros

    Public Class FiltrosService

        Public Sub Update(utilizador As String)
            Dim turmas = SQL.Q(BdItem.Basico, "select AnoLectivo, PK_Turma from M_Turma order by AnoLectivo, PK_Turma", SQL.EmptyParam).Rows.Cast(Of DataRow)
            Dim porAno = turmas.GroupBy(Function(r) CInt(r("AnoLectivo"))).ToDictionary(Function(g) g.Key, Function(g) g.Select(Function(r) CInt(r("PK_Turma"))).ToList())
            Call New LogService(utilizador).SetLog("Filtros", porAno.ToJson())
        End Sub

    End Class

End Namespace
