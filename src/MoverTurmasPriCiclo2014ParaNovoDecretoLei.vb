' Moves one school year's classes off their current course curricula and onto cloned courses
' stamped with internal code 367. RunClassesMigration drives the whole run. It loads each class's
' curriculum-matrix rows and clones each distinct old course once. It then repoints every row to
' the clone's matrix entry with the same discipline and option group, across three tables. Once
' per new course it copies display, active and per-year evaluation settings from the old entries.
' Every change carries TaskName, and the same row list is logged before the run and emailed after
' it.
Imports GalmelioMais.Auxilio
Imports GalmelioMais.Core
Imports GalmelioMais.Core.Shared
Imports GalmelioServices.EnsinoBasico
Imports GalmelioDal.DALENSINOBASICO
Imports GalmelioDal
Imports SubSonic
Imports ServiceStack.Text

Public Class MoverTurmasPriCiclo2014ParaNovoDecretoLei
	''' <summary>
	''' Marker written as ModifiedBy and passed to Save, the log service and the curriculum service,
	''' so every row this migration touches shares it.
	''' </summary>
	Private Const TaskName As String = "BA1433E9-C296-4999-AB54-63954A09CE67"

	''' <summary>
	''' One result row: a class paired with one matrix entry it offers. The query's column aliases
	''' must match these property names, including the inherited Matrix ones, for ExecuteTypedList
	''' to fill them.
	''' </summary>
	Private Class ClassMatrix
		Inherits Matrix

		Public Property ClassID As Integer
		Public Property ClassName As String
		Public Property CourseID As Integer
		Public Property CourseName As String
	End Class

	''' <summary>
	''' Links an old course to its clone. A course whose clone has no stored row gets no entry.
	''' </summary>
	Private Class CoursesID
		Public Property CourseIDOld As Integer
		Public Property CourseIDNew As Integer
	End Class

	Private Class Matrix
		Public Property MatrixID As Integer
		Public Property DisciplineID As Integer
		Public Property GroupOptionID As Integer
	End Class

	Public Sub RunClassesMigration(schoolYear As Integer)
		If GetIfSchoolIsFromAcores() Then
			Return
		End If

		Dim coursesIDList As List(Of Integer)

		Dim classes = GetClassesMatrixOnBadCourses(schoolYear)
		' Rows already moved onto code-367 courses are filtered out, so a rerun only sees what is
		' left. An empty result ends the run before logging, cloning or email.
		If classes.Count = 0 Then
			Return
		End If

		Dim logService = New LogService(TaskName, "")
		logService.SetLog("D64D3812-39B1-42C5-9956-4F5D12F0CA17", classes.ToJson(), Nothing, "")

		' Several classes on one course give rows with the same CourseID. The clone step removes
		' the duplicates, so each old course is cloned once.
		Dim newCoursesID = CloneOldCoursesAndChangeCodesToNewOne(classes.Select(Function(x) x.CourseID), schoolYear)

		coursesIDList = New List(Of Integer)

		'Clona matriz antigo para o novo ID
		For Each cls In classes
			Dim courseMapping = newCoursesID.Find(Function(x) x.CourseIDOld = cls.CourseID)
			' Without a mapping, the rows for this course keep their old matrix.
			If courseMapping Is Nothing Then
				Continue For
			End If
			Dim matriz = GetMatrix(courseMapping.CourseIDNew)

			' After the first replacement, the old ID no longer exists for this class, so any
			' further match updates nothing.
			For Each newMatrix In matriz.Where(Function(x)
												   Return x.DisciplineID = cls.DisciplineID _
														  AndAlso x.GroupOptionID = cls.GroupOptionID
											   End Function)
				ReplaceMatrixID(cls.MatrixID, newMatrix.MatrixID, cls.ClassID, schoolYear)
			Next
			' Keeps the configuration copy to once per new course. Example: classes A and B on old
			' course 10, cloned as 25, copy the settings only while A is handled.
			If Not coursesIDList.Contains(courseMapping.CourseIDNew) Then
				CopyMatrixConfigurations(courseMapping.CourseIDOld, courseMapping.CourseIDNew)
				coursesIDList.Add(courseMapping.CourseIDNew)
			End If
		Next

		Email.Send("Mover 1º ciclo novo decreto de lei", String.Format("D64D3812-39B1-42C5-9956-4F5D12F0CA17<br />", schoolYear) & classes.ToJson(),
				   Email.EMAILS.CyleRo)
	End Sub

	Private Function GetClassesMatrixOnBadCourses(schoolYear As Integer) As List(Of ClassMatrix)
		' A class appears once for each matrix entry it is offered. Only classes of the given year
		' with Fk_Ano 5 to 8, on courses whose code is not 367, are returned.
		Return DB.Select(Turma.Columns.Pk_Turma & " ClassID",
							Turma.Columns.Designacao & " ClassName",
							Curso.Columns.Pk_Curso & " CourseID",
							Curso.Columns.DecretoLei & " CourseName",
							MatrizCurricular.Columns.Pk_MatrizCurricular & " MatrixID",
							MatrizCurricular.Columns.Fk_Disciplina & " DisciplineID",
							MatrizCurricular.Columns.Fk_GrupoOpcaoDisciplinar & " GroupOptionID").
			From(Curso.Schema).
			InnerJoin(MatrizCurricular.Fk_CursoColumn, Curso.Pk_CursoColumn).
			InnerJoin(OfertaCurricular.Fk_MatrizCurricularColumn, MatrizCurricular.Pk_MatrizCurricularColumn).
			InnerJoin(Turma.Pk_TurmaColumn, OfertaCurricular.Fk_TurmaColumn).
			Where(Turma.Columns.AnoLectivo).IsEqualTo(schoolYear).
			And(Turma.Columns.Fk_Ano).In(New Object() {5, 6, 7, 8}).
			And(Curso.Columns.Codigo_Interno).IsNotEqualTo(367).
			ExecuteTypedList(Of ClassMatrix)()
	End Function

	Private Function CloneOldCoursesAndChangeCodesToNewOne(oldCoursesID As IEnumerable(Of Integer), schoolYear As Integer) As List(Of CoursesID)
		Dim courseMappings = New List(Of CoursesID)

		Dim curriculoServiceNovoLayout = New CurriculosServiceNovoLayout()

		For Each courseID In oldCoursesID.Distinct()
			' Returns the new course ID. Reloading that ID and checking IsNew skips a clone with
			' no stored row, which leaves that course unmapped.
			Dim newCourseID = curriculoServiceNovoLayout.CriaCurriculo(courseID,
				"1º Ciclo - DL 91/2013", schoolYear, TaskName, 0)

			Dim course = New Curso(newCourseID)

			If course.IsNew Then
				Continue For
			End If

			' This stamp is what keeps cloned courses out of GetClassesMatrixOnBadCourses.
			course.Codigo_Interno = 367

			course.Save(TaskName)

			courseMappings.Add(New CoursesID With {
				.CourseIDOld = courseID,
				.CourseIDNew = newCourseID
			})
		Next

		Return courseMappings
	End Function

	''' <summary>
	''' Called once per class row, so the same course's entries may be read more than once.
	''' </summary>
	Private Function GetMatrix(courseID As Integer) As List(Of Matrix)
		Return DB.Select(MatrizCurricular.Columns.Pk_MatrizCurricular & " MatrixID",
							MatrizCurricular.Columns.Fk_Disciplina & " DisciplineID",
							MatrizCurricular.Columns.Fk_GrupoOpcaoDisciplinar & " GroupOptionID").
			From(MatrizCurricular.Schema).
			Where(MatrizCurricular.Columns.Fk_Curso).IsEqualTo(courseID).
			ExecuteTypedList(Of Matrix)()
	End Function

	Private Function GetIfSchoolIsFromAcores() As Boolean
		'Ver se a escola é da região dos Açores. Destes, não é feita a migração dos dados
		Dim school = New DALIDENT.Escola(1)

		Return school.Fk_Dre = 6
	End Function

	''' <summary>
	''' The three updates filter on the old ID independently. The parameter update is scoped by
	''' year, not by class, so the first row moves it for every class on that matrix; later rows
	''' find nothing left.
	''' </summary>
	Private Sub ReplaceMatrixID(oldMatrixID As Integer, newMatrixID As Integer, classID As Integer, schoolYear As Integer)
		ReplaceMatrixOnClass(oldMatrixID, newMatrixID, classID)
		ReplaceMatrixOnMISIDiscipline(oldMatrixID, newMatrixID, classID)
		ReplaceMatrixOnParametro(oldMatrixID, newMatrixID, schoolYear)
	End Sub

	Private Sub ReplaceMatrixOnClass(oldMatrixID As Integer, newMatrixID As Integer, classID As Integer)
		' Only this class's offer rows change. Other classes on the old matrix keep it until their
		' own row is processed.
		Dim updateOfertaCurricular = String.Format("UPDATE M_OfertaCurricular SET FK_MatrizCurricular = {0}, ModifiedBy = '{1}', ModifiedOn = GETDATE() WHERE FK_MatrizCurricular = {2} AND FK_Turma = {3}",
					newMatrixID, TaskName, oldMatrixID, classID)
		SQL.X(BdItem.Galmelio, updateOfertaCurricular)
	End Sub

	Private Sub ReplaceMatrixOnMISIDiscipline(oldMatrixID As Integer, newMatrixID As Integer, classID As Integer)
		Dim updateClasseDisciplina = String.Format("UPDATE D_DisciplinaTurmaMISI SET FK_MatrizCurricular = {0}, ModifiedBy = '{1}', ModifiedOn = GETDATE() WHERE FK_MatrizCurricular = {2} AND FK_Turma = {3}",
					newMatrixID, TaskName, oldMatrixID, classID)
		SQL.X(BdItem.Galmelio, updateClasseDisciplina)
	End Sub

	Private Sub ReplaceMatrixOnParametro(oldMatrixID As Integer, newMatrixID As Integer, schoolYear As Integer)
		Dim updateParamentro = String.Format("UPDATE C_ParametroCurriculoDisciplina SET FK_MatrizCurricular = {0}, ModifiedBy = '{1}', ModifiedOn = GETDATE() WHERE FK_MatrizCurricular = {2} AND AnoLectivoParametro = {3}",
			newMatrixID, TaskName, oldMatrixID, schoolYear)
		SQL.X(BdItem.Galmelio, updateParamentro)
	End Sub

	Private Sub CopyMatrixConfigurations(oldCourseID As Integer, newCourseID As Integer)
		' Entries pair by discipline and option group. An old entry with no counterpart gets no
		' settings or distributions copied.
		Dim oldMatrixCollection = New MatrizCurricularCollection().Where(MatrizCurricular.Columns.Fk_Curso, oldCourseID).Load()
		Dim newMatrixCollection = New MatrizCurricularCollection().Where(MatrizCurricular.Columns.Fk_Curso, newCourseID).Load()

		For Each matriz In oldMatrixCollection
			Dim newMatrixCorrectNew = newMatrixCollection.FirstOrDefault(Function(x)
																	Return x.Fk_Disciplina = matriz.Fk_Disciplina _
																		   AndAlso x.Fk_GrupoOpcaoDisciplinar =
																		   matriz.Fk_GrupoOpcaoDisciplinar
																End Function)

			If newMatrixCorrectNew Is Nothing Then
				Continue For
			End If
			' Reloads the entry by primary key before saving; IsNew means no stored row was found.
			Dim newMatrixRecord = New MatrizCurricular(newMatrixCorrectNew.Pk_MatrizCurricular)
			If newMatrixRecord.IsNew Then
				Continue For
			End If
			newMatrixRecord.MostraDisciplinaNaPauta = matriz.MostraDisciplinaNaPauta
			newMatrixRecord.DisciplinaActiva = matriz.DisciplinaActiva
			newMatrixRecord.Save(TaskName)

			CopyMatrixDistribuition(matriz.Pk_MatrizCurricular, newMatrixCorrectNew.Pk_MatrizCurricular)
		Next
	End Sub

	Private Sub CopyMatrixDistribuition(oldMatrixID As Integer, newMatrixID As Integer)
		Dim oldMatrixDistribuitionCollection = New DistribuicaoCurricularCollection().
			Where(DistribuicaoCurricular.Columns.Fk_MatrizCurricular, oldMatrixID).
			Load()

		Dim newMatrixDistribuitionCollection = New DistribuicaoCurricularCollection().
			Where(DistribuicaoCurricular.Columns.Fk_MatrizCurricular, newMatrixID).
			Load()

		' Distributions pair by Fk_Ano and only the evaluation type is copied. A year present in
		' just one of the two matrices is left unchanged.
		For Each oldDistribuition In oldMatrixDistribuitionCollection
			Dim newDistribuition = newMatrixDistribuitionCollection.FirstOrDefault(
								Function(x) x.Fk_Ano = oldDistribuition.Fk_Ano)
			If newDistribuition Is Nothing Then
				Continue For
			End If

			Dim dist = New DistribuicaoCurricular(newDistribuition.Pk_DistribuicaoCurricular)
			If dist.IsNew Then
				Continue For
			End If
			dist.Fk_TipoAvaliacao = oldDistribuition.Fk_TipoAvaliacao
			dist.Save(TaskName)
		Next
	End Sub
End Class
