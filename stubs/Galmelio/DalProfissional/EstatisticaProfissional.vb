' Plain stand-in for the framework's professional-course statistics: the year's professional classes, stored as EstatisticaProfissional#<year>.
Imports GalmelioMais.Core
Imports GalmelioMais.Core.Shared
Imports GalmelioServices

Namespace GalmelioProfissionalDAL

    Public Class EstatisticaProfissional

        Public Shared Sub ResetAll(ano As Integer)
            Dim turmas = SQL.Q(BdItem.Profissional, "select count(*) from PF_Turma where AnoLectivo = @ano", SQL.Parameter("@ano", ano)).Rows(0)(0)
            NewModelPersistence.SerializeModel(New Dictionary(Of String, Integer) From {{"Turmas", CInt(turmas)}}, "EstatisticaProfissional#" & ano)
        End Sub

    End Class

End Namespace
