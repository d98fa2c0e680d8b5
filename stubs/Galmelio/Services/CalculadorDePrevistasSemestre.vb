' Stand-in for the framework's semester planner: in a school of semesters an offer plans Previstas1P for the first semester and Previstas2P for the second.
Imports GalmelioMais.Core
Imports GalmelioMais.Core.Shared

Namespace GalmelioServices.Semestres

    Public Class CalculadorDePrevistasSemestre

        Public Class Prevista
            Public Property momentos As New List(Of Momento)
        End Class

        Public Class Momento
            Public Property numero As Integer
        End Class

        ''' <summary>
        ''' One entry per subject of the class, with the lessons planned in each semester.
        ''' </summary>
        Public Shared Function GetListaDisciplinasTurma(idTurma As Integer) As List(Of Prevista)
            Dim disciplinas = SQL.Q(BdItem.Basico, "select mc.FK_Disciplina, sum(isnull(ot.Previstas1P, 0)) S1, sum(isnull(ot.Previstas2P, 0)) S2 from M_OfertaCurricular oc " &
                                    "join C_MatrizCurricular mc on mc.PK_MatrizCurricular = oc.FK_MatrizCurricular join M_OfertaTurno ot on ot.FK_OfertaCurricular = oc.PK_OfertaCurricular " &
                                    "where oc.FK_Turma = @turma group by mc.FK_Disciplina", SQL.Parameter("@turma", idTurma))
            Return disciplinas.Rows.Cast(Of DataRow).Select(Function(r) New Prevista With {.momentos = {"S1", "S2"}.Select(Function(s) New Momento With {.numero = CInt(r(s))}).ToList()}).ToList()
        End Function

    End Class

End Namespace
