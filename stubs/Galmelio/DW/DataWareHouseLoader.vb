' Plain stand-in for the framework's data-warehouse builder: the year's totals of classes, enrolments and summaries.
Imports GalmelioMais.Core
Imports GalmelioMais.Core.Shared

Namespace DW

    Public Class DataWareHouseLoader

        Private ReadOnly _ano As Integer
        Private ReadOnly _acores As Boolean
        Private ReadOnly _nif As String

        Public Sub New(ano As Integer, acores As Boolean, nif As String, contexto As Object)
            _ano = ano
            _acores = acores
            _nif = nif
        End Sub

        Public Function GetWareHouse() As Dictionary(Of String, Object)
            Dim totais = SQL.Q(BdItem.Basico, "select (select count(*) from M_Turma where AnoLectivo = @ano) Turmas, " &
                               "(select count(*) from M_Matricula m join M_Turma t on t.PK_Turma = m.FK_Turma where t.AnoLectivo = @ano) Matriculas, " &
                               "(select count(*) from P_ProfessorSumario s join M_Turma t on t.PK_Turma = s.FK_Turma where t.AnoLectivo = @ano) Sumarios", SQL.Parameter("@ano", _ano)).Rows(0)
            Return New Dictionary(Of String, Object) From {{"Ano", _ano}, {"Acores", _acores}, {"Nif", _nif},
                {"Turmas", CInt(totais("Turmas"))}, {"Matriculas", CInt(totais("Matriculas"))}, {"Sumarios", CInt(totais("Sumarios"))}}
        End Function

    End Class

End Namespace
