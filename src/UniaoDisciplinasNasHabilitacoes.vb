' Merges the grade records of one discipline (the source) into another (the target) for students
' in three school cycles, then logs every change under a task id. Run stores its arguments in
' fields that every private function reads, so those functions rely on Run having set them first.
' The first phase handles students who hold grade rows in both disciplines: empty target grades
' are filled from the source row, which is then deleted. The second phase takes source rows still
' left for students enrolled at given levels in the chosen school year, and optionally one class,
' and relabels them as the target discipline. Each function returns its log lines, and Run joins
' them into one log entry.
Imports GalmelioDal
Imports GalmelioServices
Imports GalmelioMais.Core
Imports GalmelioMais.Core.Extensions
Imports GalmelioMais.Core.Extensions.Data
Imports SubSonic

Public Class UniaoDisciplinasNasHabilitacoes
    ''' <summary>
    ''' Source and target discipline keys, their names, the school year and the optional class key;
    ''' set only by Run and read by every phase function.
    ''' </summary>
    Dim pkDisciplinaDe As Int32
    Dim pkDisciplinaPara As Int32
    Dim disciplinaDe As String
    Dim disciplinaPara As String
    Dim anoLectivo As Int32
    Dim pkTurma As Int32

    ''' <summary>
    ''' The three Boolean flags choose which cycles run, and each chosen cycle runs in both phases;
    ''' with all three False nothing changes, but an empty log is still written.
    ''' </summary>
    Public Sub Run(_pkDisciplinaDe As Int32, _disciplinaDe As String, _pkDisciplinaPara As Int32, _disciplinaPara As String, taskID As String,
                   correrPriCilo As Boolean, correrSegCiclo As Boolean, correrTerCiclo As Boolean, _anoLectivo As Int32, Optional _pkTurma As Int32 = 0)
        pkDisciplinaDe = _pkDisciplinaDe
        pkDisciplinaPara = _pkDisciplinaPara
        disciplinaPara = _disciplinaPara
        disciplinaDe = _disciplinaDe
        anoLectivo = _anoLectivo
        pkTurma = _pkTurma

        Dim logService As New EnsinoBasico.LogService("", "")

        Dim strbLog As New List(Of String)

        ' All merges for the chosen cycles come before any relabelling. If relabelling ran first,
        ' a student with both disciplines would end up with two target rows, and the merge would
        ' then find only one distinct discipline and skip them.
        If correrTerCiclo Then strbLog.AddRange(TerCiclo)
        If correrSegCiclo Then strbLog.AddRange(SegCiclo)
        If correrPriCilo Then strbLog.AddRange(PriCiclo)

        If correrTerCiclo Then strbLog.AddRange(TerCiclo2Fase)
        If correrSegCiclo Then strbLog.AddRange(SegCiclo2Fase)
        If correrPriCilo Then strbLog.AddRange(PriCiclo2Fase)

        ' The lines from every phase are written as a single log entry under taskID, one line per
        ' change.
        logService.SetLog(taskID, String.Join(vbNewLine, strbLog), Nothing, "")
    End Sub

#Region "Uniao notas de disciplinas nos alunos com 2 disciplinas"

    Private Function TerCiclo() As List(Of String)
        ' Finds students with more than one grade row across the two disciplines, for example rows
        ' for source 3 and target 8. This phase is not limited by school year or class, unlike the
        ' second phase.
        Dim tbl = SQL.Q(SubSonicHelper.ConnString.SubsonicProviderHelpers.Ident, "Select FK_Aluno from D_Habilitacoes3Ciclo join D_Habilitacoes3CicloNotas on PK_Habilitacoes3Ciclo=FK_Habilitacoes3Ciclo where FK_Disciplina in (" & pkDisciplinaDe & ", " & pkDisciplinaPara & ") group by FK_Aluno having(count(fk_aluno) > 1)", SQL.EmptyParam)

        Dim strbLog As New List(Of String)

        For Each row As DataRow In tbl.Rows
            'Carrega as notas em memoria
            Using tblNotas = SQL.Q(SubSonicHelper.ConnString.SubsonicProviderHelpers.Ident, "SELECT PK_Habilitacoes3CicloNotas, Nota7Ano, Nota8Ano, Nota9Ano, AnoLect7Ano, AnoLect8Ano, AnoLect9Ano, FK_Disciplina" _
                                                            & " FROM D_Habilitacoes3CicloNotas JOIN D_Habilitacoes3Ciclo ON FK_Habilitacoes3Ciclo = PK_Habilitacoes3Ciclo" _
                                                            & " WHERE FK_Disciplina IN (" & pkDisciplinaDe & ", " & pkDisciplinaPara & ") AND FK_Aluno = " & row.Try("FK_Aluno", 0), SQL.EmptyParam)

                ' The HAVING count can also match a student with two rows of the same discipline;
                ' requiring two distinct disciplines skips that case, since one of the row lookups
                ' below would find nothing.
                If tblNotas.Distinct("FK_Disciplina").Count >= 2 Then
                    ' If a student has several rows of one discipline, only the first is used,
                    ' both for the merge and for the delete.
                    Dim rowDe = tblNotas.Select("FK_Disciplina = " & pkDisciplinaDe).First
                    Dim rowPara = tblNotas.Select("FK_Disciplina = " & pkDisciplinaPara).First

                    ' Before anything changes, both the source and target rows are logged with
                    ' their grades and keys, so the log keeps the source values that the delete
                    ' below removes.
                    strbLog.Add("3º Ciclo -> " & disciplinaDe & " -> {0} -> PK_Habilitacoes3CicloNotas = {4} - 7Ano = {1} - 8Ano = {2} - 9Ano = {3}".FormatWith(row.Try("FK_Aluno", 0), rowDe.Try("Nota7Ano"), rowDe.Try("Nota8Ano"), rowDe.Try("Nota9Ano"), rowDe.Try("PK_Habilitacoes3CicloNotas", 0)))
                    strbLog.Add("3º Ciclo -> " & disciplinaPara & " -> {0} -> PK_Habilitacoes3CicloNotas = {4} - 7Ano = {1} - 8Ano = {2} - 9Ano = {3}".FormatWith(row.Try("FK_Aluno", 0), rowPara.Try("Nota7Ano"), rowPara.Try("Nota8Ano"), rowPara.Try("Nota9Ano"), rowPara.Try("PK_Habilitacoes3CicloNotas", 0)))

                    ' A source grade is copied only where the target grade is null or empty, so
                    ' existing target grades always win. Example: target 7Ano = '4', source = '5'
                    ' keeps '4'; target 8Ano = '', source = '3' becomes '3'. Its school year goes with it.
                    SQL.X(SubSonicHelper.ConnString.SubsonicProviderHelpers.Ident, "UPDATE D_Habilitacoes3CicloNotas SET Nota7Ano = '" & Replace(rowDe.Try("Nota7Ano"), "'", "''") & "', AnoLect7Ano = @ano WHERE (Nota7Ano is null or nota7Ano = '') and (PK_Habilitacoes3CicloNotas = " & rowPara.Try("PK_Habilitacoes3CicloNotas", 0) & ")", SQL.Parameter("@ano", rowDe("AnoLect7Ano")))
                    ' Same fill-if-empty rule for the 8th-year grade; the school year comes from
                    ' the source row and is passed as a parameter.
                    SQL.X(SubSonicHelper.ConnString.SubsonicProviderHelpers.Ident, "UPDATE D_Habilitacoes3CicloNotas SET Nota8Ano = '" & Replace(rowDe.Try("Nota8Ano"), "'", "''") & "', AnoLect8Ano = @ano WHERE (Nota8Ano is null or nota8Ano = '') and (PK_Habilitacoes3CicloNotas = " & rowPara.Try("PK_Habilitacoes3CicloNotas", 0) & ")", SQL.Parameter("@ano", rowDe("AnoLect8Ano")))
                    SQL.X(SubSonicHelper.ConnString.SubsonicProviderHelpers.Ident, "UPDATE D_Habilitacoes3CicloNotas SET Nota9Ano = '" & Replace(rowDe.Try("Nota9Ano"), "'", "''") & "', AnoLect9Ano = @ano WHERE (Nota9Ano is null or nota9Ano = '') and (PK_Habilitacoes3CicloNotas = " & rowPara.Try("PK_Habilitacoes3CicloNotas", 0) & ")", SQL.Parameter("@ano", rowDe("AnoLect9Ano")))
                    ' The source row is deleted whether or not any grade was copied, so any source
                    ' grade whose target slot was already filled is lost; only the log keeps it.
                    SQL.X(SubSonicHelper.ConnString.SubsonicProviderHelpers.Ident, "delete D_Habilitacoes3CicloNotas where PK_Habilitacoes3CicloNotas = " & rowDe.Try("PK_Habilitacoes3CicloNotas", 0), SQL.EmptyParam)
                End If
            End Using
        Next

        Return strbLog
    End Function

    Private Function SegCiclo() As List(Of String)
        ' Second-cycle version of the merge, with the same rules as the third cycle but covering
        ' only the 5th- and 6th-year grades.
        Dim tbl = SQL.Q(SubSonicHelper.ConnString.SubsonicProviderHelpers.Ident, "Select FK_Aluno from D_Habilitacoes2Ciclo join D_Habilitacoes2CicloNotas on PK_Habilitacoes2Ciclo=FK_Habilitacoes2Ciclo where FK_Disciplina in (" & pkDisciplinaDe & ", " & pkDisciplinaPara & ") group by FK_Aluno having(count(fk_aluno) > 1)", SQL.EmptyParam)
        Dim strbLog As New List(Of String)

        For Each row As DataRow In tbl.Rows
            'Carrega as notas em memoria
            Using tblNotas = SQL.Q(SubSonicHelper.ConnString.SubsonicProviderHelpers.Ident, "SELECT PK_Habilitacoes2CicloNotas, Nota5Ano, Nota6Ano, AnoLect5Ano, AnoLect6Ano, FK_Disciplina" _
                                                       & " FROM D_Habilitacoes2CicloNotas JOIN D_Habilitacoes2Ciclo ON FK_Habilitacoes2Ciclo = PK_Habilitacoes2Ciclo" _
                                                       & " WHERE FK_Disciplina IN (" & pkDisciplinaDe & ", " & pkDisciplinaPara & ") AND FK_Aluno = " & row.Try("FK_Aluno", 0), SQL.EmptyParam)

                ' Skips students whose two rows share one discipline, as in the third cycle.
                If tblNotas.Distinct("FK_Disciplina").Count >= 2 Then
                    Dim rowDe = tblNotas.Select("FK_Disciplina = " & pkDisciplinaDe).First
                    Dim rowPara = tblNotas.Select("FK_Disciplina = " & pkDisciplinaPara).First

                    strbLog.Add("2º Ciclo -> " & disciplinaDe & " -> {0} -> PK_Habilitacoes2CicloNotas = {3} - 5Ano = {1} - 6Ano = {2}".FormatWith(row.Try("FK_Aluno", 0), rowDe.Try("Nota5Ano"), rowDe.Try("Nota6Ano"), rowDe.Try("PK_Habilitacoes2CicloNotas", 0)))
                    strbLog.Add("2º Ciclo -> " & disciplinaPara & " -> {0} -> PK_Habilitacoes2CicloNotas = {3} - 5Ano = {1} - 6Ano = {2}".FormatWith(row.Try("FK_Aluno", 0), rowPara.Try("Nota5Ano"), rowPara.Try("Nota6Ano"), rowPara.Try("PK_Habilitacoes2CicloNotas", 0)))

                    ' Fills the target's 5th-year grade and its school year only when the target
                    ' grade is null or empty; an existing target grade is kept.
                    SQL.X(SubSonicHelper.ConnString.SubsonicProviderHelpers.Ident, "UPDATE D_Habilitacoes2CicloNotas SET Nota5Ano = '" & Replace(rowDe.Try("Nota5Ano"), "'", "''") & "', AnoLect5Ano = @ano WHERE (Nota5Ano is null or nota5Ano = '') and (PK_Habilitacoes2CicloNotas = " & rowPara.Try("PK_Habilitacoes2CicloNotas", 0) & ")", SQL.Parameter("@ano", rowDe("AnoLect5Ano")))
                    SQL.X(SubSonicHelper.ConnString.SubsonicProviderHelpers.Ident, "UPDATE D_Habilitacoes2CicloNotas SET Nota6Ano = '" & Replace(rowDe.Try("Nota6Ano"), "'", "''") & "', AnoLect6Ano = @ano WHERE (Nota6Ano is null or nota6Ano = '') and (PK_Habilitacoes2CicloNotas = " & rowPara.Try("PK_Habilitacoes2CicloNotas", 0) & ")", SQL.Parameter("@ano", rowDe("AnoLect6Ano")))
                    ' Removes the source row after both fill attempts; the target row is what
                    ' remains for the student.
                    SQL.X(SubSonicHelper.ConnString.SubsonicProviderHelpers.Ident, "delete D_Habilitacoes2CicloNotas where PK_Habilitacoes2CicloNotas = " & rowDe.Try("PK_Habilitacoes2CicloNotas", 0), SQL.EmptyParam)
                End If
            End Using
        Next

        Return strbLog
    End Function

    Private Function PriCiclo() As List(Of String)
        ' First-cycle version of the merge; only the 4th-year grade and its school year are
        ' copied.
        Dim tbl = SQL.Q(SubSonicHelper.ConnString.SubsonicProviderHelpers.Ident, "Select FK_Aluno from D_Habilitacoes1Ciclo join D_Habilitacoes1CicloNotas on PK_Habilitacoes1Ciclo=FK_Habilitacoes1Ciclo where FK_Disciplina in (" & pkDisciplinaDe & ", " & pkDisciplinaPara & ") group by FK_Aluno having(count(fk_aluno) > 1)", SQL.EmptyParam)
        Dim strbLog As New List(Of String)

        For Each row As DataRow In tbl.Rows
            'Carrega as notas em memoria
            Using tblNotas = SQL.Q(SubSonicHelper.ConnString.SubsonicProviderHelpers.Ident, "SELECT PK_Habilitacoes1CicloNotas, Nota4Ano, AnoLect4Ano, FK_Disciplina" _
                                                & " FROM D_Habilitacoes1CicloNotas JOIN D_Habilitacoes1Ciclo ON FK_Habilitacoes1Ciclo = PK_Habilitacoes1Ciclo" _
                                                & " WHERE FK_Disciplina IN (" & pkDisciplinaDe & ", " & pkDisciplinaPara & ") AND FK_Aluno = " & row.Try("FK_Aluno", 0), SQL.EmptyParam)

                If tblNotas.Distinct("FK_Disciplina").Count >= 2 Then
                    Dim rowDe = tblNotas.Select("FK_Disciplina = " & pkDisciplinaDe).First
                    Dim rowPara = tblNotas.Select("FK_Disciplina = " & pkDisciplinaPara).First

                    strbLog.Add("1º Ciclo -> " & disciplinaDe & " -> {0} -> PK_Habilitacoes1CicloNotas = {1} - 4Ano = {2}".FormatWith(row.Try("FK_Aluno", 0), rowDe.Try("PK_Habilitacoes1CicloNotas", 0), rowDe.Try("Nota4Ano")))
                    strbLog.Add("1º Ciclo -> " & disciplinaPara & " -> {0} -> PK_Habilitacoes1CicloNotas = {1} - 4Ano = {2}".FormatWith(row.Try("FK_Aluno", 0), rowPara.Try("PK_Habilitacoes1CicloNotas", 0), rowPara.Try("Nota4Ano")))

                    ' Same rule: the source's 4th-year grade and year are written only into an
                    ' empty target grade.
                    SQL.X(SubSonicHelper.ConnString.SubsonicProviderHelpers.Ident, "UPDATE D_Habilitacoes1CicloNotas SET Nota4Ano = '" & Replace(rowDe.Try("Nota4Ano"), "'", "''") & "', AnoLect4Ano = @ano WHERE (Nota4Ano is null or Nota4Ano = '') and (PK_Habilitacoes1CicloNotas = " & rowPara.Try("PK_Habilitacoes1CicloNotas", 0) & ")", SQL.Parameter("@ano", rowDe("AnoLect4Ano")))
                    ' Deletes the source row, leaving only the target row for this student.
                    SQL.X(SubSonicHelper.ConnString.SubsonicProviderHelpers.Ident, "delete D_Habilitacoes1CicloNotas where PK_Habilitacoes1CicloNotas = " & rowDe.Try("PK_Habilitacoes1CicloNotas", 0), SQL.EmptyParam)
                End If
            End Using
        Next

        Return strbLog
    End Function

#End Region

#Region "Uniao 2 disciplinas no mesmo ciclo de ensino com dois anos lectivos diferentes"

    Private Function TerCiclo2Fase() As List(Of String)
        ' The level keys 11, 12 and 13 are matched against the enrolment level in
        ' ListarAlunosXAnos, within the school year and optional class set by Run.
        Dim alunosIDs = ListarAlunosXAnos({11, 12, 13})
        Dim Log As New List(Of String)

        ' With no enrolled students, no grade query is built and an empty log is returned.
        If alunosIDs.Count = 0 Then Return Log

        Dim utilSRV As New GLOBAL_.UtilService
        ' The isnull defaults keep these columns free of DBNull, so the CStr calls in the log line
        ' below do not meet a null value.
        Using tbl = SQL.Q(SubSonicHelper.ConnString.SubsonicProviderHelpers.Ident, "select PK_Habilitacoes3CicloNotas, isnull(FK_Aluno,0) FK_Aluno, isnull(AnoLect7Ano, 0) AnoLect7Ano, isnull(Nota7Ano, '') Nota7Ano, isnull(AnoLect8Ano, 0) AnoLect8Ano, isnull(Nota8Ano, '') Nota8Ano, isnull(AnoLect9Ano, 0) AnoLect9Ano, isnull(Nota9Ano, '') Nota9Ano from D_Habilitacoes3Ciclo join D_Habilitacoes3CicloNotas on PK_Habilitacoes3Ciclo=FK_Habilitacoes3Ciclo where FK_Disciplina = " & pkDisciplinaDe & " and FK_Aluno in " & utilSRV.BuildIN(alunosIDs, ""), SQL.EmptyParam)
            For Each row As DataRow In tbl.Rows
                ' Logs every selected column as "name = value" joined by " -> ", giving the row's
                ' full state before it is relabelled.
                Log.Add("3º ciclo -> Mudou " & disciplinaDe & " -> " & String.Join(" -> ", tbl.ColumnNames.Select(Function(x) x & " = " & CStr(row(x)))))
                ' Moves the row to the target discipline by changing only its key and name; grades
                ' and school years stay as they are. After the first phase, these are source rows
                ' of students with no target row.
                SQL.X(SubSonicHelper.ConnString.SubsonicProviderHelpers.Ident, "update D_Habilitacoes3CicloNotas set FK_Disciplina = " & pkDisciplinaPara & ", NomeDisciplina = '" & Replace(disciplinaPara, "'", "''") & "' where PK_Habilitacoes3CicloNotas = " & row.Try("PK_Habilitacoes3CicloNotas", 0), SQL.EmptyParam)
            Next
        End Using
        Return Log
    End Function

    Private Function SegCiclo2Fase() As List(Of String)
        ' Same relabelling for the second cycle, using the level keys 9 and 10.
        Dim alunosIDs = ListarAlunosXAnos({9, 10})
        Dim Log As New List(Of String)

        If alunosIDs.Count = 0 Then Return Log

        Dim utilSRV As New GLOBAL_.UtilService
        ' Again isnull keeps the logged columns free of DBNull for the CStr calls.
        Using tbl = SQL.Q(SubSonicHelper.ConnString.SubsonicProviderHelpers.Ident, "select PK_Habilitacoes2CicloNotas, isnull(FK_Aluno,0) FK_Aluno, isnull(AnoLect5Ano, 0) AnoLect5Ano, isnull(Nota5Ano, '') Nota5Ano, isnull(AnoLect6Ano, 0) AnoLect6Ano, isnull(Nota6Ano, '') Nota6Ano from D_Habilitacoes2Ciclo join D_Habilitacoes2CicloNotas on PK_Habilitacoes2Ciclo=FK_Habilitacoes2Ciclo where FK_Disciplina = " & pkDisciplinaDe & " and FK_Aluno in " & utilSRV.BuildIN(alunosIDs, ""), SQL.EmptyParam)
            For Each row As DataRow In tbl.Rows
                Log.Add("2º ciclo -> Mudou " & disciplinaDe & " -> " & String.Join(" -> ", tbl.ColumnNames.Select(Function(x) x & " = " & CStr(row(x)))))
                ' Points the second-cycle row at the target discipline; its grades are left
                ' unchanged.
                SQL.X(SubSonicHelper.ConnString.SubsonicProviderHelpers.Ident, "update D_Habilitacoes2CicloNotas set FK_Disciplina = " & pkDisciplinaPara & ", NomeDisciplina = '" & Replace(disciplinaPara, "'", "''") & "' where PK_Habilitacoes2CicloNotas = " & row.Try("PK_Habilitacoes2CicloNotas", 0), SQL.EmptyParam)
            Next
        End Using
        Return Log
    End Function

    Private Function PriCiclo2Fase() As List(Of String)
        ' Same relabelling for the first cycle, using the level keys 5 to 8.
        Dim alunosIDs = ListarAlunosXAnos({5, 6, 7, 8})
        Dim Log As New List(Of String)

        If alunosIDs.Count = 0 Then Return Log

        Dim utilSRV As New GLOBAL_.UtilService
        ' Reads the school years for four years but only the 4th-year grade; every selected column
        ' goes into the log line.
        Using tbl = SQL.Q(SubSonicHelper.ConnString.SubsonicProviderHelpers.Ident, "select PK_Habilitacoes1CicloNotas, isnull(FK_Aluno,0) FK_Aluno, isnull(AnoLect1Ano, 0) AnoLect1Ano, isnull(AnoLect2Ano, 0) AnoLect2Ano, isnull(AnoLect3Ano, 0) AnoLect3Ano, isnull(AnoLect4Ano, 0) AnoLect4Ano,  isnull(Nota4Ano, '') Nota4Ano from D_Habilitacoes1Ciclo join D_Habilitacoes1CicloNotas on PK_Habilitacoes1Ciclo=FK_Habilitacoes1Ciclo where FK_Disciplina = " & pkDisciplinaDe & " and FK_Aluno in " & utilSRV.BuildIN(alunosIDs, ""), SQL.EmptyParam)
            For Each row As DataRow In tbl.Rows
                Log.Add("1º ciclo -> Mudou " & disciplinaDe & " -> " & String.Join(" -> ", tbl.ColumnNames.Select(Function(x) x & " = " & CStr(row(x)))))
                ' Points the first-cycle row at the target discipline and renames it, keeping its
                ' grade.
                SQL.X(SubSonicHelper.ConnString.SubsonicProviderHelpers.Ident, "update D_Habilitacoes1CicloNotas set FK_Disciplina = " & pkDisciplinaPara & ", NomeDisciplina = '" & Replace(disciplinaPara, "'", "''") & "' where PK_Habilitacoes1CicloNotas = " & row.Try("PK_Habilitacoes1CicloNotas", 0), SQL.EmptyParam)
            Next
        End Using
        Return Log
    End Function

    Private Function ListarAlunosXAnos(pksAnos As IEnumerable(Of Int32)) As List(Of Int32)
        ' Builds a query that joins enrolments to classes, keeping enrolments whose level is in
        ' pksAnos and whose class belongs to the chosen school year; the student key is aliased as
        ' FK.
        Dim qry = DALENSINOBASICO.DB.Select(DALENSINOBASICO.Matricula.Columns.Fk_Aluno & " FK").From(DALENSINOBASICO.Matricula.Schema).InnerJoin(DALENSINOBASICO.Turma.Pk_TurmaColumn, DALENSINOBASICO.Matricula.Fk_TurmaColumn).Where(DALENSINOBASICO.Matricula.Columns.Fk_Nivel).In(pksAnos).And(DALENSINOBASICO.Turma.Columns.AnoLectivo).IsEqualTo(anoLectivo)

        ' A class key of 0, the default in Run, leaves the query open to all classes of that year;
        ' a positive key narrows it to one class.
        If pkTurma > 0 Then qry.And(DALENSINOBASICO.Matricula.Columns.Fk_Turma).IsEqualTo(pkTurma)
        Using tbl = qry.ExecuteDataSet.Tables(0)
            ' Removes duplicate student keys, for example a student enrolled twice in the same
            ' year, so each appears only once in the IN list built from this result.
            Return tbl.Distinct("FK").ToList
        End Using
    End Function

#End Region

End Class
