' Finds H_Horario rows that share the same values in the twelve columns from
' ListarColunasAComparar. Run emails them as an HTML table, and RunCleaning deletes all but the
' newest row of each group. ListarHorariosComRegistosRepetidos groups on that column list, keeps
' groups with more than one row and logs them. ApagarRegistosMaisAntigos takes one group row and
' rebuilds a WHERE clause from the same column list, with values formatted by EscapeToSQL. Because
' one list drives both the grouping and the matching, a column added there changes both steps
' together.
Imports GalmelioServices.EnsinoBasico
Imports GalmelioMais.Core
Imports GalmelioMais.Core.Extensions
Imports GalmelioMais.Core.Shared
Imports GalmelioServices
Public Class NotificacaoDeRegistosDuplicadosNosHorarios
	Implements ITaskGalmelio

#Region " Class 'Column' "

	''' <summary>
	''' Holds only a column name, used to build the GROUP BY, the SELECT list and the per-group
	''' WHERE clause.
	''' </summary>
	Private Class Column

		Public Property Nome As String

	End Class

#End Region

	Public ReadOnly Property Application As AppItem Implements ITaskGalmelio.Application
		Get

			Return AppItem.EnsinoBasico
		End Get
	End Property

	Public ReadOnly Property Description As String Implements ITaskGalmelio.Description
		Get

			Return "Notificar se existem registos de horários repetidos"
		End Get
	End Property

	''' <summary>
	''' Gates and logs Run, while TaskID logs RunCleaning, so the notification and the cleanup are
	''' tracked apart.
	''' </summary>
	Public ReadOnly Property TaskIDWarning As String
		Get

			Return "87DC2058-2786-42AC-86C5-33F8CCA101B9"
		End Get
	End Property

	Public ReadOnly Property TaskID As String
		Get

			Return "B7BAB1FB-C66A-4351-93CA-BEA969EACB84"
		End Get
	End Property

	Public Sub Run() Implements ITaskGalmelio.Run

		With New LogService(Me.TaskName, "")

			If Not .CanRunTask(Me.TaskIDWarning, 60) Then Exit Sub

			'Warning

			Using dt As DataTable = Me.ListarHorariosComRegistosRepetidos()

				' Nothing is sent when no group repeats, but SetLog below still runs.
				If dt.Rows.Count > 0 Then

					Email.Send(Me.TaskName, dt.ToHTML(1), Email.EMAILS.CyleRo)

				End If

			End Using

			.SetLog(Me.TaskIDWarning)

		End With

	End Sub

	''' <summary>
	''' Each result row is one set of column values that occurs more than once. For example, three
	''' identical rows give a single result row, and the count itself is not selected.
	''' </summary>
	Private Function ListarHorariosComRegistosRepetidos() As DataTable
		Dim query As String = "select {0} from H_Horario group by {0} having count(*) > 1"

		Using dt = SQL.Q(BdItem.Identificadores, query.FormatWith(String.Join(", ", Me.ListarColunasAComparar().Select(Function(x) x.Nome))))

			' Logs the groups each time it is called, so both Run and RunCleaning add a log entry.
			With New LogService(Me.TaskName, "")
				.SetLog("3CB30A17-64D5-4816-BB53-52E580E45C7A", dt)
			End With

			Return dt

		End Using
	End Function

	''' <summary>
	''' Unlike Run, this does not call CanRunTask, so it runs every time it is invoked.
	''' </summary>
	Public Sub RunCleaning()

		With New LogService(Me.TaskName, "")

			For Each dr As DataRow In Me.ListarHorariosComRegistosRepetidos().Rows
				ApagarRegistosMaisAntigos(dr)
			Next

			.SetLog(Me.TaskID)

		End With

	End Sub

	Private Sub ApagarRegistosMaisAntigos(dr As DataRow)
		' Newest rows come first, so the row to keep is always at index 0.
		Dim query As String = "select pk_horario from H_Horario where {0} order by createdon desc"

		' A NULL in the group matches only NULL, as GROUP BY grouped it: a NULL Dia gives
		' "Dia is null", and a row whose Dia is '19000101' is another group.
		Using dt = SQL.Q(BdItem.Identificadores, query.FormatWith(String.Join(" and ", Me.ListarColunasAComparar() _
																	.Select(Function(c) If(dr.IsNull(c.Nome), "{0} is null", "{0}={1}").FormatWith(c.Nome, Me.EscapeToSQL(dr(c.Nome)))))))
			' Starting at 1 keeps the newest row. A group of three rows deletes rows 1 and 2, and
			' rows with equal createdon leave the choice of kept row to the server's ordering.
			For i As Integer = 1 To dt.Rows.Count - 1
				Dim dr2 As DataRow = dt.Rows(i)
				' Try falls back to 0 when pk_horario cannot be read as an Integer.
				SQL.X(BdItem.Identificadores, "delete h_horario where pk_horario={0}".FormatWith(GalmelioMais.Core.Extensions.Data.DataRows.Try(Of Integer)(dr2, "pk_horario", 0)))
			Next
		End Using

	End Sub

	''' <summary>
	''' A DateTime becomes a quoted yyyyMMdd literal with its time dropped, and an Integer stays
	''' bare. A String is quoted with apostrophes doubled, so O'Neil becomes 'O''Neil', and any
	''' other type is returned as is.
	''' </summary>
	Private Function EscapeToSQL(value As Object) As Object

		If TypeOf value Is DateTime Then
			'Format date/datetime to yyyyMMdd
			Return "'{0}'".FormatWith(CDate(value).ToString("yyyyMMdd"))
		ElseIf TypeOf value Is Integer Then
			'Format integer
			Return "{0}".FormatWith(value)
		ElseIf TypeOf value Is String Then
			'Format string
			Return "'{0}'".FormatWith(CStr(value).Replace("'", "''"))
		End If

		Return value
	End Function

	''' <summary>
	''' Twelve columns, and their order fixes the order of the SELECT, GROUP BY and WHERE terms.
	''' </summary>
	Private Function ListarColunasAComparar() As IEnumerable(Of Column)
		Return {New Column With {.Nome = "Dia"},
				New Column With {.Nome = "HoraInicio"},
				New Column With {.Nome = "HoraTermo"},
				New Column With {.Nome = "NumeroTurno"},
				New Column With {.Nome = "GrupoApoio"},
				New Column With {.Nome = "FK_Professor"},
				New Column With {.Nome = "FK_Turma"},
				New Column With {.Nome = "FK_Disciplina"},
				New Column With {.Nome = "FK_GrupoOpcaoDisciplinar"},
				New Column With {.Nome = "FK_ActividadeNaoLectiva"},
				New Column With {.Nome = "FK_Sala"},
				New Column With {.Nome = "FK_TipoDisciplina"}}

	End Function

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
	''' Same text as Description, and used as the email subject and the LogService name.
	''' </summary>
	Public ReadOnly Property TaskName As String Implements ITaskGalmelio.TaskName
		Get

			Return "Notificar se existem registos de horários repetidos"
		End Get
	End Property

End Class
