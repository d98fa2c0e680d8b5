' Plain stand-in for the framework's lesson-plan tracking: per offer of the year, lessons planned and summaries given, stored as Planificacao#<year>.
Imports GalmelioMais.Core
Imports GalmelioMais.Core.Shared

Namespace GalmelioServices

    Public Class TrackingService

        Public Sub BuildTrackingStucture(ano As Integer)
            Dim datas = SQL.Q(BdItem.Ident, "select P1DataInicio, P3DataFim from D_AnoLectivo where Ano = @ano", SQL.Parameter("@ano", ano)).Rows(0)
            Dim ofertas = SQL.Q(BdItem.Basico, "select ot.PK_OfertaTurno OfertaTurno, isnull(ot.Previstas1P, 0) + isnull(ot.Previstas2P, 0) + isnull(ot.Previstas3P, 0) Previstas, " &
                                "(select count(*) from P_ProfessorSumario s where s.FK_OfertaTurno = ot.PK_OfertaTurno and s.DataSumario between @inicio and @fim) Dadas " &
                                "from M_OfertaTurno ot join M_OfertaCurricular oc on oc.PK_OfertaCurricular = ot.FK_OfertaCurricular join M_Turma t on t.PK_Turma = oc.FK_Turma where t.AnoLectivo = @ano",
                                SQL.Parameter("@ano", ano), SQL.Parameter("@inicio", datas("P1DataInicio")), SQL.Parameter("@fim", datas("P3DataFim")))
            Dim estrutura = ofertas.Rows.Cast(Of DataRow).Select(Function(r) ofertas.Columns.Cast(Of DataColumn).ToDictionary(Function(c) c.ColumnName, Function(c) CInt(r(c)))).ToList()
            NewModelPersistence.SerializeModel(estrutura, "Planificacao#" & ano)
        End Sub

    End Class

End Namespace
