' Checks whether any absence records for individual support sessions lack a linked summary
' (FK_SumarioApoio null or 0), and can fill those links in. The parameterless GetIfHasBadData
' looks up the active school year and passes it to the year overload. That overload turns the year
' into a date range from the start of period 1 to the end of period 3, and GetBadData counts the
' matching rows. Run sends one "FaltasApoioIndividualSemSumario" message with the school's NIF and
' name when such rows exist. RunCorrection logs the offending rows and then runs FillSummaryID
' over the same range. SetupDataConnections feeds the same dictionary entries to both the SubSonic
' providers and the SQL helper.
Imports GalmelioMais.Core
Imports GalmelioMais.Core.Extensions
Imports GalmelioMais.Core.Shared
Imports GalmelioServices.EnsinoBasico
Imports GalmelioDal
Imports i9.Telemetry.KeenIO
Imports i9.Telemetry
Public Class NotificacaoDeFaltasDeApoiosIndividuaisSemFKSumario
	Implements ITaskGalmelio

#Region " Class 'Escola' "

	''' <summary>
	''' Payload for Tasks.Send, which takes an array of IAmTaskMessage carrying the school's NIF and
	''' name.
	''' </summary>
	Private Class Escola
		Implements IAmTaskMessage

		Public Property NIF() As String Implements i9.Telemetry.KeenIO.IAmTaskMessage.NIF
		Public Property NomeEscola() As String Implements i9.Telemetry.KeenIO.IAmTaskMessage.NomeEscola
	End Class

#End Region

	Public ReadOnly Property Application As AppItem Implements ITaskGalmelio.Application
		Get

			Return AppItem.EnsinoBasico
		End Get
	End Property

	Public ReadOnly Property Description As String Implements ITaskGalmelio.Description
		Get

			Return "Notifica sem existem faltas de apoios individuais sem sumários"
		End Get
	End Property

	''' <summary>
	''' Both CanRunTask and SetLog in Run use this id, so the run gate and its log entry share one
	''' key.
	''' </summary>
	Public ReadOnly Property TaskID As String
		Get

			Return "27BC579B-9906-4644-88CA-17E64ADB836F"
		End Get
	End Property

	Public Sub Run() Implements ITaskGalmelio.Run

		With New LogService(Me.TaskName, "")

			' When the gate refuses, the method returns before SetLog, so nothing is logged for
			' that attempt.
			If Not .CanRunTask(Me.TaskID, 60) Then Exit Sub

			If Me.GetIfHasBadData() Then

				' The NIF and name sent come from the school record loaded with key 1.
				Dim dadosEscola As New DALIDENT.Escola(1)

				Call New Tasks().Send("FaltasApoioIndividualSemSumario", {New Escola With {.NIF = dadosEscola.Nif, .NomeEscola = dadosEscola.NomeEscola}})

			End If

			' Reached whether or not bad rows were found, so the log entry marks a completed check
			' rather than a notification.
			.SetLog(Me.TaskID)

		End With

	End Sub

	Public Sub RunCorrection(schoolYear As Integer, user As String, ip As String)

		With New LogService(user, ip)

			Dim anoLectivoServices As New AnoLectivoService()

			Dim minDate As DateTime = anoLectivoServices.DaDatasPeriodoAnoLectivo(1, schoolYear, False).Min
			Dim maxDate As DateTime = anoLectivoServices.DaDatasPeriodoAnoLectivo(3, schoolYear, False).Max

			' The rows are logged before FillSummaryID runs, so the log keeps the unlinked
			' absences as they were before the update.
			Using dt As DataTable = GetBadData(minDate, maxDate)

				.SetLog("DE6016C5-D4D0-4D66-ADC2-AB61EA193375", dt)

			End Using


			'Corrige os erros
			FillSummaryID(schoolYear, minDate, maxDate)

		End With

	End Sub

	''' <summary>
	''' True when the range holds at least one unlinked absence; an empty result gives False.
	''' </summary>
	Public Function GetIfHasBadData(beginAt As DateTime, endAt As DateTime) As Boolean

		Return GetBadData(beginAt, endAt).Rows.Count > 0

	End Function

	Public Function GetIfHasBadData(schoolYear As Integer) As Boolean

		Dim anoLectivoServices As New AnoLectivoService()

		'Descobre o âmbito do ano lectivo
		Dim minDate As DateTime = anoLectivoServices.DaDatasPeriodoAnoLectivo(1, schoolYear, False).Min
		Dim maxDate As DateTime = anoLectivoServices.DaDatasPeriodoAnoLectivo(3, schoolYear, False).Max

		Return GetIfHasBadData(minDate, maxDate)

	End Function

	Public Function GetIfHasBadData() As Boolean

		Dim anoLectivoServices As New AnoLectivoService()

		'Descobre o ano lectivo ativo
		Dim schoolYear As Integer = anoLectivoServices.GetAnoLectivoActivo(1)

		Return GetIfHasBadData(schoolYear)

	End Function

	''' <summary>
	''' The dictionary indexer throws KeyNotFoundException if any of the ten BdItem keys is missing,
	''' before later connections are set.
	''' </summary>
	Public Sub SetupDataConnections(connections As Generic.Dictionary(Of BdItem, String)) Implements ITaskGalmelio.SetupDataConnections

		GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Basico.SetDefaultConnectionString(connections(BdItem.Basico))
		GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Ident.SetDefaultConnectionString(connections(BdItem.Identificadores))
		GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Efa.SetDefaultConnectionString(connections(BdItem.ProvaEfa))
		GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.FModulares.SetDefaultConnectionString(connections(BdItem.FichasDeModulos))
		GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Imagens.SetDefaultConnectionString(connections(BdItem.Imagens))
		GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Misi.SetDefaultConnectionString(connections(BdItem.MiSI))
		GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Pessoal.SetDefaultConnectionString(connections(BdItem.Pessoal))
		GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Profissional.SetDefaultConnectionString(connections(BdItem.Profissionais))
		GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Recorrente.SetDefaultConnectionString(connections(BdItem.CursosSegundaOportunidade))
		GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Sase.SetDefaultConnectionString(connections(BdItem.Notas))

		SQL.SetConnectionString(BdItem.Basico, connections(BdItem.Basico))
		SQL.SetConnectionString(BdItem.Identificadores, connections(BdItem.Identificadores))
		SQL.SetConnectionString(BdItem.ProvaEfa, connections(BdItem.ProvaEfa))
		SQL.SetConnectionString(BdItem.FichasDeModulos, connections(BdItem.FichasDeModulos))
		SQL.SetConnectionString(BdItem.Imagens, connections(BdItem.Imagens))
		SQL.SetConnectionString(BdItem.MiSI, connections(BdItem.MiSI))
		SQL.SetConnectionString(BdItem.Pessoal, connections(BdItem.Pessoal))
		SQL.SetConnectionString(BdItem.Profissionais, connections(BdItem.Profissionais))
		SQL.SetConnectionString(BdItem.CursosSegundaOportunidade, connections(BdItem.CursosSegundaOportunidade))
		SQL.SetConnectionString(BdItem.Notas, connections(BdItem.Notas))

	End Sub

	''' <summary>
	''' Also used as the LogService name and, cut to 50 characters, as ModifiedBy in FillSummaryID.
	''' </summary>
	Public ReadOnly Property TaskName As String Implements ITaskGalmelio.TaskName
		Get

			Return "Faltas de apoios individuais sem relação a um sumário"
		End Get
	End Property

#Region " PRIVATE METHODS "

	Private Function GetBadData(beginAt As DateTime, endAt As DateTime) As DataTable

		' BETWEEN includes both end dates, and ISNULL(...,0)=0 treats a null link and a zero link
		' alike as missing.
		Dim listErrorsSQL As String = DALENSINOBASICO.DB.Select().From(DALENSINOBASICO.SumarioFaltaApoioIndividual.Schema).BuildSqlStatement() & " WHERE " & DALENSINOBASICO.SumarioFaltaApoioIndividual.Columns.DataFalta & " BETWEEN '" & beginAt.ToSqlDate() & "' AND '" & endAt.ToSqlDate() & "' AND ISNULL(" & DALENSINOBASICO.SumarioFaltaApoioIndividual.Columns.Fk_SumarioApoio & ", 0) = 0"

		Using dt = SQL.Q(BdItem.Basico, listErrorsSQL)
			Return dt
		End Using

	End Function

	''' <summary>
	''' Joins each support file to summaries with the same subject, teacher and group, then to
	''' absences with the same student, subject, date and start and end times. It sets
	''' FK_SumarioApoio to that summary's primary key, limited to support files of the given school
	''' year and to unlinked absences in the range.
	''' </summary>
	Private Sub FillSummaryID(schoolYear As Integer, beginAt As DateTime, endAt As DateTime)

		Dim mySql As String = "update A_SumarioFaltaApoioIndividual set FK_SumarioApoio = PK_SumarioApoioIndividual, ModifiedBy = '{0}', ModifiedOn = getdate() from A_FichaApoio fa join A_SumarioApoioIndividual sai on fa.Fk_Disciplina=sai.FK_Disciplina and fa.FK_ProfessorApoio=sai.FK_Professor and fa.Grupo=sai.Grupo join A_SumarioFaltaApoioIndividual sfai on fa.FK_Aluno=sfai.FK_Aluno and sai.FK_Disciplina=sfai.FK_Disciplina and sai.DataSumario=sfai.DataFalta and sai.HoraInicio=sfai.HoraInicio and sai.HoraTermo=sfai.HoraTermo where fa.AnoLectivo = {1} and isnull(sfai.FK_SumarioApoio,0) = 0and sfai.datafalta between '{2}' and '{3}'"

		' The task name has 53 characters, so Left keeps only the first 50 for ModifiedBy.
		SQL.X(BdItem.Basico, mySql.FormatWith(Left(Me.TaskName, 50), schoolYear, beginAt.ToSqlDate(), endAt.ToSqlDate()))

	End Sub

#End Region

End Class
