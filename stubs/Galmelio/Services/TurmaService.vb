' Stand-in for the framework's class service: classes in M_Turma, year names in D_NomeAnoEscolar.
Imports GalmelioMais.Core
Imports GalmelioMais.Core.Shared
Imports GalmelioMais.Core.Extensions.Data

Namespace GalmelioServices.EnsinoBasico

    Public Class TurmaService

        ''' <summary>
        ''' The name of the class's school year and its designation, e.g. "1.º ano A".
        ''' </summary>
        Public Function DaNomeAnoTurma(pkTurma As Integer) As String
            Using dt = SQL.Q(BdItem.Basico, "select Nome, Designacao from M_Turma join D_NomeAnoEscolar on FK_Ano = PK_NomeAnoEscolar where PK_Turma = @pkTurma", SQL.Parameter("@pkTurma", pkTurma))
                Return If(dt.Rows.Count = 0, "", dt.Rows(0).Try("Nome") & " " & dt.Rows(0).Try("Designacao"))
            End Using
        End Function

        ''' <summary>
        ''' Those of the classes given that belong to the school, in the order given.
        ''' </summary>
        Public Function Get_ListaTurmas(pksTurma As IEnumerable(Of Integer), pkEscola As Integer) As List(Of DALDTOs.DTOTurmas)
            Using dt = SQL.Q(BdItem.Basico, "select PK_Turma from M_Turma where FK_Escola = @pkEscola", SQL.Parameter("@pkEscola", pkEscola))
                Dim daEscola = dt.Distinct("PK_Turma")
                Return pksTurma.Where(Function(pk) daEscola.Contains(pk)).Select(Function(pk) New DALDTOs.DTOTurmas With {.PK_Turma = pk}).ToList()
            End Using
        End Function

    End Class

End Namespace
