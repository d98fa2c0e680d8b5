' Counts the missing summary events of the active school year for each teacher and stores the
' counts as a serialized model keyed by that year. The class has the same members as the task
' classes but implements no interface. Run catches any exception and logs it.
Imports System.Linq
Imports GalmelioMais.Core
Imports GalmelioServices
Imports GalmelioServices.GLOBAL_
Imports GalmelioServices.GLOBAL_.Mensagens
Imports GalmelioDal.DALIDENT
Imports GalmelioDal.DALENSINOBASICO
Imports System.Data.SqlClient

Public Class RecalcularSumarioEmFalta

    Public ReadOnly Property Application As GalmelioMais.Core.Shared.AppItem
        Get
            Return GalmelioMais.Core.Shared.AppItem.EnsinoBasico
        End Get
    End Property

    Public ReadOnly Property Description As String
        Get
            Return "Recalcular sumários em falta"
        End Get
    End Property

    Public Sub Run()
        Try
            Dim anoLectivoActivo As New AnoLectivo(AnoLectivo.Columns.Activo, 1)
            ' The end date is the earlier of now and 30 August of the year after Ano at 23:59:59,
            ' so a run made in the following October stops at that cap.
            Dim hoje = {Now, New DateTime(anoLectivoActivo.Ano + 1, 8, 30, 23, 59, 59)}.Min

            Dim eventosEmFalta = (New SumariosService).GetEventosEmFalta(anoLectivoActivo.P1DataInicio, hoje, anoLectivoActivo.Ano, 0, False)
            ' Key fields make the anonymous type compare by value, so Distinct yields one entry
            ' per ProfessorId and Professor pair.
            Dim listaProfessor = eventosEmFalta.Select(Function(l) New With {Key .ProfessorId = l.ProfessorId, Key .Professor = l.Professor}).Distinct

            Dim sumarios As New List(Of GalmelioDal.Dashboard.SumariosEmFalta)

            For Each prof In listaProfessor

                ' Each teacher's count comes from a fresh scan of the full event list, one pass
                ' per teacher.
                Dim numEventosEmFalta = eventosEmFalta.FindAll(Function(y) y.ProfessorId = prof.ProfessorId).Count

                Dim sum As New GalmelioDal.Dashboard.SumariosEmFalta With {
                    .idProfessor = prof.ProfessorId,
                    .professor = prof.Professor,
                    .numSumariosEmFalta = numEventosEmFalta
                }

                sumarios.Add(sum)

            Next

            ' The list is serialized under a key derived from the active year's Ano.
            NewModelPersistence.SerializeModel(sumarios, GalmelioDal.Dashboard.SumariosEmFalta.GenerateSumarioEmFaltaKey(anoLectivoActivo.Ano))

        Catch ex As Exception
            Dim log As New GalmelioServices.EnsinoBasico.LogService(Me.Description, "")
            log.SetLog(ex.ToString)
        End Try
    End Sub

    Public ReadOnly Property TaskName As String
        Get
            Return "Recalcular sumários em falta"
        End Get
    End Property

End Class
