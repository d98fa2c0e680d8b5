' Recomputes how far planned lessons have been met for the active school year and stores two
' results, one for the whole school and one per teacher. Run adds up the planned lesson counts and
' builds optional date filters from them. It then counts the qualifying lesson summaries and the
' teacher absences, turns both into percentages of the planned total, and serializes them with
' NewModelPersistence. Once that part finishes or its error is logged, Run calls CalcProfessores,
' which repeats the same steps for each teacher and writes them all as one dictionary. Every query
' goes through SQL.Q, so it depends on the connection strings that SetupDataConnections registers.
Imports System.Data.SqlClient
Imports GalmelioMais.Core.Extensions.Data
Imports GalmelioDal
Imports GalmelioMais.Core.Extensions
Imports GalmelioServices
Imports GalmelioServices.Semestres
Imports GalmelioDal.DALIDENT
Imports GalmelioMais.Core
Imports GalmelioMais.Core.Extensions.Collections
Imports GalmelioMais.Core.Shared
Imports GalmelioDal.Dashboard

''' <summary>
''' Task contract implementation: SetupDataConnections supplies the connection strings and Run does
''' all of the computing and writing.
''' </summary>
Public Class RecalcularCumprimentoDasPrevistas
    Implements GalmelioMais.Core.Shared.ITaskGalmelio

    ''' <summary>
    ''' Typed row for ToTypedList. Its property names match the column aliases Id, P1, P2, P3 and
    ''' IdProfessor used by the two per-teacher queries in CalcProfessores.
    ''' </summary>
    Private Class Previstas
        Public Property Id As Integer
        Public Property P1 As Integer
        Public Property P2 As Integer
        Public Property P3 As Integer
        Public Property IdProfessor As Integer
    End Class

    Public ReadOnly Property Application() As GalmelioMais.Core.Shared.AppItem Implements ITaskGalmelio.Application
        Get
            Return AppItem.I
        End Get
    End Property

    ''' <summary>
    ''' Also passed to LogService in both Catch blocks, so changing this text changes the name that
    ''' errors are logged under.
    ''' </summary>
    Public ReadOnly Property Description As String Implements ITaskGalmelio.Description
        Get
            Return "Recalcular cumprimento das previstas"
        End Get
    End Property

    ''' <summary>
    ''' The school-wide calculation runs inside its own Try, and exceptions there are only logged.
    ''' CalcProfessores is called after that Try, so it also runs after a logged failure.
    ''' </summary>
    Sub Run() Implements ITaskGalmelio.Run
        Try
            ' The AnoLectivo loaded by Activo = 1 supplies Ano, which filters every query here,
            ' and the three start and end dates used for the date filters.
            Dim anoLetivoAtivo As New AnoLectivo(AnoLectivo.Columns.Activo, 1)
            Dim anoAtual = anoLetivoAtivo.Ano

            'Previstas
            'BUSCAR TOTAIS
            Dim OfertasTurnoPrevistas As DataTable = SQL.Q(BdItem.Basico, "select pk_ofertaturno, sum(M_OfertaTurno.previstas1p) P1,sum(M_OfertaTurno.previstas2p) P2,sum(M_OfertaTurno.previstas3p) P3 from m_turma join M_OfertaCurricular on PK_Turma = FK_Turma join M_OfertaTurno on PK_OfertaCurricular = FK_OfertaCurricular where AnoLectivo = " & anoAtual & " group by PK_OfertaTurno", SQL.EmptyParam)
            ' One row per turma of the current year, holding the turma's own previstas1p..3p sums.
            Dim TurmaPrevistas As DataTable = SQL.Q(BdItem.Basico, "select pk_turma, sum(previstas1p)P1, sum(previstas2p)P2, sum(previstas3p)P3 from m_turma where AnoLectivo = " & anoAtual & " group by pk_turma", SQL.EmptyParam)

            ' Exit Sub leaves Run entirely. When both tables are empty, nothing is serialized and
            ' CalcProfessores is not called either.
            If OfertasTurnoPrevistas.Rows.Count = 0 And TurmaPrevistas.Rows.Count = 0 Then
                Exit Sub
            End If


            ' Denominator for both stored percentages. It is built either from the semester
            ' calculator or from the P1..P3 sums, never from both.
            Dim totalMomentos = 0
            ' Each list collects the ids whose matching sum is positive. The Turno lists hold
            ' offer ids and the Turma lists hold turma ids, split by column 1, 2 or 3.
            Dim Turno1Momento As List(Of Integer) = New List(Of Integer)
            Dim Turno2Momento As List(Of Integer) = New List(Of Integer)
            Dim Turno3Momento As List(Of Integer) = New List(Of Integer)
            Dim Turma1Momento As List(Of Integer) = New List(Of Integer)
            Dim Turma2Momento As List(Of Integer) = New List(Of Integer)
            Dim Turma3Momento As List(Of Integer) = New List(Of Integer)
            ' Holds SQL condition fragments. It stays empty in semester mode, which leaves the
            ' summary count without a date filter.
            Dim MomentosSemSemestreDaDataSource As List(Of String) = New List(Of String)
            Dim escolaAtual As Escola = New Escola(1)


            ' Semester mode needs both UsaSemestres and AnoInicialSemestres not later than
            ' anoAtual. With AnoInicialSemestres one year after anoAtual, the date-range path
            ' below is used.
            If escolaAtual.UsaSemestres Then
                If escolaAtual.AnoInicialSemestres <= anoAtual Then
                    ' Only turma ids are used here, and the offer rows are ignored. Each turma
                    ' adds the numero of every momento of every discipline that
                    ' GetListaDisciplinasTurma returns. Null or empty results add nothing.
                    For Each IdTurma In TurmaPrevistas.Distinct("pk_turma")

                        Dim prevList As List(Of CalculadorDePrevistasSemestre.Prevista) = CalculadorDePrevistasSemestre.GetListaDisciplinasTurma(IdTurma)

                        If prevList IsNot Nothing AndAlso prevList.Any Then
                            totalMomentos += prevList.SelectMany(Function(x) x.momentos).Sum(Function(x) x.numero)
                        End If

                    Next
                    ' The jump skips the whole Do block, so the Turno and Turma lists and the
                    ' fragment list stay empty.
                    GoTo CalculaProfessores
                End If
            End If

            ' Runs exactly once. It only groups the non-semester path that the GoTo above jumps
            ' over.
            Do 'Else
                Dim datainicio1p As Date = anoLetivoAtivo.P1DataInicio
                Dim datafim1p As Date = anoLetivoAtivo.P1DataFim
                Dim datainicio2p As Date = anoLetivoAtivo.P2DataInicio
                Dim datafim2p As Date = anoLetivoAtivo.P2DataFim
                Dim datainicio3p As Date = anoLetivoAtivo.P3DataInicio
                Dim datafim3p As Date = anoLetivoAtivo.P3DataFim

                For Each p As DataRow In OfertasTurnoPrevistas.Rows
                    ' The second argument, 0, is the default handed to Try for each column.
                    Dim Id = p.Try("pk_ofertaturno", 0)
                    Dim P1 = p.Try("P1", 0)
                    Dim P2 = p.Try("P2", 0)
                    Dim P3 = p.Try("P3", 0)
                    ' Example: a row with P1 = 10, P2 = 0 and P3 = 8 adds 18 to totalMomentos. Its
                    ' id goes into Turno1Momento and Turno3Momento only.
                    totalMomentos += P1 + P2 + P3
                    If P1 > 0 Then Turno1Momento.Add(Id)
                    If P2 > 0 Then Turno2Momento.Add(Id)
                    If P3 > 0 Then Turno3Momento.Add(Id)
                Next
                For Each p As DataRow In TurmaPrevistas.Rows
                    Dim Id = p.Try("pk_turma", 0)
                    Dim P1 = p.Try("P1", 0)
                    Dim P2 = p.Try("P2", 0)
                    Dim P3 = p.Try("P3", 0)
                    totalMomentos += P1 + P2 + P3
                    If P1 > 0 Then Turma1Momento.Add(Id)
                    If P2 > 0 Then Turma2Momento.Add(Id)
                    If P3 > 0 Then Turma3Momento.Add(Id)
                Next
                ' Each non-empty list becomes one fragment that pairs its ids with the date range
                ' of the same number. Example: offers 4 and 9 in Turno1Momento give fk_ofertaturno
                ' in (4,9) with datasumario between P1DataInicio and P1DataFim.
                If Turno1Momento.Count > 0 Then MomentosSemSemestreDaDataSource.Add("(fk_ofertaturno in (" & String.Join(",", Turno1Momento) & ") and datasumario between '" & datainicio1p.ToSqlDate & "' and '" & datafim1p.ToSqlDate & "') ")
                If Turno2Momento.Count > 0 Then MomentosSemSemestreDaDataSource.Add("(fk_ofertaturno in (" & String.Join(",", Turno2Momento) & ") and datasumario between '" & datainicio2p.ToSqlDate & "' and '" & datafim2p.ToSqlDate & "') ")
                If Turno3Momento.Count > 0 Then MomentosSemSemestreDaDataSource.Add("(fk_ofertaturno in (" & String.Join(",", Turno3Momento) & ") and datasumario between '" & datainicio3p.ToSqlDate & "' and '" & datafim3p.ToSqlDate & "') ")
                ' The turma fragments filter on fk_turma instead of fk_ofertaturno but use the
                ' same three date ranges.
                If Turma1Momento.Count > 0 Then MomentosSemSemestreDaDataSource.Add("(fk_turma in (" & String.Join(",", Turma1Momento) & ") and datasumario between '" & datainicio1p.ToSqlDate & "' and '" & datafim1p.ToSqlDate & "') ")
                If Turma2Momento.Count > 0 Then MomentosSemSemestreDaDataSource.Add("(fk_turma in (" & String.Join(",", Turma2Momento) & ") and datasumario between '" & datainicio2p.ToSqlDate & "' and '" & datafim2p.ToSqlDate & "') ")
                If Turma3Momento.Count > 0 Then MomentosSemSemestreDaDataSource.Add("(fk_turma in (" & String.Join(",", Turma3Momento) & ") and datasumario between '" & datainicio3p.ToSqlDate & "' and '" & datafim3p.ToSqlDate & "') ")
            Loop While False

CalculaProfessores:

            Dim condi As String = ""
            ' The fragments are joined with OR and the group is added with AND. A summary counts
            ' when it matches any one fragment. An empty list adds no condition.
            If MomentosSemSemestreDaDataSource IsNot Nothing AndAlso MomentosSemSemestreDaDataSource.Any Then condi = " and (" & String.Join(" or ", MomentosSemSemestreDaDataSource) & ")"
            ' Counts the current year's summaries that have a non-zero turma, disciplina and offer
            ' and zero values in all three substitution columns.
            Dim aulasLecionadas As DataTable = SQL.Q(BdItem.Basico, "select count(PK_ProfessorSumario) Aulas from P_ProfessorSumario join m_turma on FK_Turma = PK_Turma where FK_Turma <> 0 and FK_Disciplina <> 0 and FK_OfertaTurno <> 0 and FK_ProfessorQueFoiSubstituido = 0 and FK_DisciplinaQueFoiSubstituida=0 and FK_OfertaTurnoDiscSubstituida = 0 and AnoLectivo = " & anoAtual & condi, SQL.EmptyParam)

            ' Counts absences of every teacher in the Ident database with Aplicacao
            ' 'InovarAlunos'. dia is compared with text built from anoAtual and anoAtual + 1, so
            ' the span starts in the current year and ends in the next. FirstCell(0) passes 0 as
            ' the default.
            Dim restoFalta As Integer = SQL.Q(BdItem.Ident, "SELECT count(PK_ProfessorFalta) FROM P_ProfessorFalta where Aplicacao = 'InovarAlunos' and dia between '" & anoAtual & "0901' and '" & anoAtual + 1 & "0831'", SQL.EmptyParam).FirstCell(0)


            'CUMPRIMENTO
            Dim firstAulasLecionadas = aulasLecionadas.FirstCell(0)

            'Calcular
            Dim PercTotalRedLine As Double

            Dim CumprimentosDePrevistas As New Dictionary(Of String, Double)()
            CumprimentosDePrevistas("%") = Math.Round((firstAulasLecionadas * 100) / totalMomentos, 2, MidpointRounding.AwayFromZero)
            ' Red line: absences times 100 over the planned total, rounded to a whole number.
            ' Example: 7 over 500 gives 1.4, stored as 1. With AwayFromZero, an exact 2.5 becomes
            ' 3.
            PercTotalRedLine = Math.Round((restoFalta * 100) / totalMomentos, 0, MidpointRounding.AwayFromZero)

            ' totalMomentos is an Integer, but "/" yields a Double. With zero planned lessons the
            ' quotient is Infinity, or NaN when the count is also zero, and Math.Round keeps it.
            ' Either case is stored as 0, for the red line and for the stored percentage.
            If Double.IsInfinity(PercTotalRedLine) Then PercTotalRedLine = 0
            If Double.IsNaN(PercTotalRedLine) Then PercTotalRedLine = 0

            Dim CumprimentosDePrevistasDS As New Dictionary(Of String, Double)()
            ' Example: 450 summaries over 500 planned gives 90, kept to two decimals.
            CumprimentosDePrevistasDS("%") = Math.Round((firstAulasLecionadas * 100) / totalMomentos, 2, MidpointRounding.AwayFromZero)
            If Double.IsInfinity(CumprimentosDePrevistasDS("%")) Then CumprimentosDePrevistasDS("%") = 0
            If Double.IsNaN(CumprimentosDePrevistasDS("%")) Then CumprimentosDePrevistasDS("%") = 0

            ' data stamps the time of the calculation, and dataSource carries the "%" entry.
            Dim CumprimentosDePrevistasDB As Dashboard.CumprimentoDePrevistas = New Dashboard.CumprimentoDePrevistas() With {
                .data = Now(),
                .percentagemRedLine = PercTotalRedLine,
                .dataSource = CumprimentosDePrevistasDS
            }
            ' Serialization sits inside the Try, so an exception at any earlier step leaves
            ' nothing written for the school-wide figure.
            NewModelPersistence.SerializeModel(CumprimentosDePrevistasDB, Dashboard.CumprimentoDePrevistas.GenerateCumprimentosDePrevistasKey(anoLetivoAtivo.Ano))

        Catch ex As Exception
            ' The exception is not rethrown, so Run continues to CalcProfessores.
            Call New GalmelioServices.EnsinoBasico.LogService(Description, "").SetLog(ex.ToString())
        End Try

        ' Reached after success or a logged exception, but not after the early Exit Sub.
        CalcProfessores()

    End Sub

    ''' <summary>
    ''' Builds one entry per teacher, keyed by Pk_Professor, and serializes the whole dictionary
    ''' once at the end. Teachers with no offers and no directed turmas get no entry. An exception
    ''' anywhere discards the dictionary, and only the log is written.
    ''' </summary>
    Private Sub CalcProfessores()
        Try

            ' Takes every teacher id in the Professor table, with no year filter. These ids feed
            ' both IN lists below.
            Dim idProfessores = DB.Select(Professor.Columns.Pk_Professor).From(Professor.Schema).ExecuteDataSet().Tables(0).Distinct(Professor.Columns.Pk_Professor)
            ' Without teachers the method returns and serializes nothing.
            If idProfessores Is Nothing OrElse Not idProfessores.Any Then Return
            Dim anoLetivoAtivo As New AnoLectivo(AnoLectivo.Columns.Activo, 1)
            Dim anoAtual = anoLetivoAtivo.Ano
            Dim datainicio1p As Date = anoLetivoAtivo.P1DataInicio
            Dim datafim1p As Date = anoLetivoAtivo.P1DataFim
            Dim datainicio2p As Date = anoLetivoAtivo.P2DataInicio
            Dim datafim2p As Date = anoLetivoAtivo.P2DataFim
            Dim datainicio3p As Date = anoLetivoAtivo.P3DataInicio
            Dim datafim3p As Date = anoLetivoAtivo.P3DataFim

            'PROFESSORES Previstas
            'BUSCAR TOTAIS
            Dim dictPrevistas As New Dictionary(Of Integer, CumprimentoDePrevistasProfessor)()
            Dim escolaAtual As Escola = New Escola(1)
            ' Same condition as the nested Ifs in Run, folded into one flag.
            Dim usaSemestres As Boolean = escolaAtual.UsaSemestres AndAlso Not escolaAtual.AnoInicialSemestres > anoAtual
            Dim strProfessores As String = String.Join(", ", idProfessores)
            ' Joining M_OfertaProfessor and grouping by offer and teacher gives an offer shared by
            ' two teachers one row for each of them. Each row carries the offer's full P1..P3
            ' sums.
            Dim ofertasPorProfessor = SQL.Q(BdItem.Basico, "select pk_ofertaturno Id, sum(M_OfertaTurno.previstas1p) P1,sum(M_OfertaTurno.previstas2p) P2,sum(M_OfertaTurno.previstas3p) P3, FK_Professor IdProfessor from m_turma join M_OfertaCurricular on PK_Turma = FK_Turma join M_OfertaTurno on PK_OfertaCurricular = FK_OfertaCurricular join M_OfertaProfessor on PK_OfertaTurno = FK_OfertaTurno where AnoLectivo = " & anoAtual & " and FK_Professor IN (" & strProfessores & ") group by PK_OfertaTurno, FK_Professor", SQL.EmptyParam).ToTypedList(Of Previstas)()
            ' Groups the offer rows by IdProfessor so each teacher's rows can be looked up in the
            ' loop.
            Dim prevProfessprDict As Dictionary(Of Integer, List(Of Previstas)) = ofertasPorProfessor.GroupBy(Function(x) x.IdProfessor).ToDictionary(Function(x) x.Key, Function(v) v.ToList())

            ' Turmas that each teacher directs, through FK_ProfessorDirectorTurma, with one row
            ' per turma and its own sums.
            Dim tvmPrevistas As DataTable = SQL.Q(BdItem.Basico, "select pk_turma Id, sum(previstas1p)P1, sum(previstas2p)P2, sum(previstas3p)P3, FK_ProfessorDirectorTurma IdProfessor from m_turma where AnoLectivo = " & anoAtual & " and FK_ProfessorDirectorTurma IN (" & strProfessores & ") group by pk_turma, FK_ProfessorDirectorTurma", SQL.EmptyParam)
            Dim tvmDtPrevist = tvmPrevistas.ToTypedList(Of Previstas)()
            Dim turmasDtList As Dictionary(Of Integer, List(Of Previstas)) = tvmDtPrevist.GroupBy(Function(x) x.IdProfessor).ToDictionary(Function(x) x.Key, Function(v) v.ToList())

            Dim prevUsaSemstrs As Dictionary(Of Integer, List(Of CalculadorDePrevistasSemestre.Prevista)) = New Dictionary(Of Integer, List(Of CalculadorDePrevistasSemestre.Prevista))()
            ' The semester lists are loaded for every directed turma, even when usaSemestres is
            ' false. Only non-empty results are stored, and the ContainsKey check further down
            ' relies on that.
            Dim idsTurmas = tvmPrevistas.Distinct("Id")

            If idsTurmas IsNot Nothing AndAlso idsTurmas.Any Then
                For Each idTurma In idsTurmas
                    Dim d = CalculadorDePrevistasSemestre.GetListaDisciplinasTurma(idTurma)
                    If d IsNot Nothing AndAlso d.Any Then prevUsaSemstrs(idTurma) = d
                Next
            End If

            ' A teacher whose id is in neither dictionary gets two empty lists from Try, fails the
            ' check below and gets no entry.
            For Each idProfessor In idProfessores
                Dim ofertasProfessor = prevProfessprDict.Try(idProfessor, New List(Of Previstas)())
                Dim turmaAsProfessor = turmasDtList.Try(idProfessor, New List(Of Previstas)())
                If ofertasProfessor.Count <> 0 Or turmaAsProfessor.Count <> 0 Then
                    ' Per-teacher denominator, built the same two ways as totalMomentos in Run.
                    Dim firstTotalMomento As Integer = 0
                    Dim Turno1Momento As List(Of Integer) = New List(Of Integer)
                    Dim Turno2Momento As List(Of Integer) = New List(Of Integer)
                    Dim Turno3Momento As List(Of Integer) = New List(Of Integer)
                    Dim Turma1Momento As List(Of Integer) = New List(Of Integer)
                    Dim Turma2Momento As List(Of Integer) = New List(Of Integer)
                    Dim Turma3Momento As List(Of Integer) = New List(Of Integer)
                    Dim dsPrevistas As List(Of String) = New List(Of String)

                    ' Here only the directed turmas' momento numbers are summed, and the lists and
                    ' fragments are left empty.
                    If usaSemestres Then

                        For Each ttid In turmaAsProfessor.Select(Function(x) x.Id)
                            If prevUsaSemstrs.ContainsKey(ttid) Then
                                firstTotalMomento += prevUsaSemstrs(ttid).SelectMany(Function(x) x.momentos).Sum(Function(x) x.numero)
                            End If
                        Next

                        ' In semester mode the jump skips the Continue For below. A teacher with a
                        ' zero total is still stored, with 0 for both values. Only classes the
                        ' teacher directs are counted here; the offer rows in ofertasProfessor are
                        ' not added.
                        GoTo CalcAulasDados
                    End If

                    ' Same accumulation as in Run, limited to this teacher's offers and directed
                    ' turmas.
                    For Each t As Previstas In ofertasProfessor
                        firstTotalMomento += (t.P1 + t.P2 + t.P3)
                        If t.P1 > 0 Then Turno1Momento.Add(t.Id)
                        If t.P2 > 0 Then Turno2Momento.Add(t.Id)
                        If t.P3 > 0 Then Turno3Momento.Add(t.Id)
                    Next
                    For Each t As Previstas In turmaAsProfessor
                        firstTotalMomento += (t.P1 + t.P2 + t.P3)
                        If t.P1 > 0 Then Turma1Momento.Add(t.Id)
                        If t.P2 > 0 Then Turma2Momento.Add(t.Id)
                        If t.P3 > 0 Then Turma3Momento.Add(t.Id)
                    Next
                    If Turno1Momento.Count > 0 Then dsPrevistas.Add("(fk_ofertaturno in (" & String.Join(",", Turno1Momento) & ") and datasumario between '" & datainicio1p.ToSqlDate & "' and '" & datafim1p.ToSqlDate & "') ")
                    If Turno2Momento.Count > 0 Then dsPrevistas.Add("(fk_ofertaturno in (" & String.Join(",", Turno2Momento) & ") and datasumario between '" & datainicio2p.ToSqlDate & "' and '" & datafim2p.ToSqlDate & "') ")
                    If Turno3Momento.Count > 0 Then dsPrevistas.Add("(fk_ofertaturno in (" & String.Join(",", Turno3Momento) & ") and datasumario between '" & datainicio3p.ToSqlDate & "' and '" & datafim3p.ToSqlDate & "') ")
                    If Turma1Momento.Count > 0 Then dsPrevistas.Add("(fk_turma in (" & String.Join(",", Turma1Momento) & ") and datasumario between '" & datainicio1p.ToSqlDate & "' and '" & datafim1p.ToSqlDate & "') ")
                    If Turma2Momento.Count > 0 Then dsPrevistas.Add("(fk_turma in (" & String.Join(",", Turma2Momento) & ") and datasumario between '" & datainicio2p.ToSqlDate & "' and '" & datafim2p.ToSqlDate & "') ")
                    If Turma3Momento.Count > 0 Then dsPrevistas.Add("(fk_turma in (" & String.Join(",", Turma3Momento) & ") and datasumario between '" & datainicio3p.ToSqlDate & "' and '" & datafim3p.ToSqlDate & "') ")

                    ' Outside semester mode, a teacher whose rows all have zero P1..P3 produces no
                    ' fragments and is left out of the dictionary.
                    If Not dsPrevistas.Any() Then Continue For


' Reached by falling through from the date-fragment path or by the GoTo from the semester path.
CalcAulasDados:
                    Dim condi As String = ""
                    ' In semester mode dsPrevistas is empty, so the count has no date filter.
                    If dsPrevistas IsNot Nothing AndAlso dsPrevistas.Any Then condi = " and (" & String.Join(" or ", dsPrevistas) & ")"
                    ' The join to P_ProfessorPresenteSumario, filtered on p.FK_Professor, counts
                    ' summaries where this teacher is recorded as present. The exclusions are the
                    ' same as in the school-wide count.
                    Dim aulasLecionadasProfessores As DataTable = SQL.Q(BdItem.Basico, "select count(PK_ProfessorSumario) Aulas from P_ProfessorSumario join m_turma on FK_Turma = PK_Turma join P_ProfessorPresenteSumario p on PK_ProfessorSumario = FK_ProfessorSumario where FK_Turma <> 0 and FK_Disciplina <> 0 and FK_OfertaTurno <> 0 and FK_ProfessorQueFoiSubstituido = 0 and FK_DisciplinaQueFoiSubstituida=0 and FK_OfertaTurnoDiscSubstituida = 0 and AnoLectivo = " & anoAtual & " and p.FK_Professor = " & idProfessor & condi, SQL.EmptyParam)
                    ' The same absence window as in Run, limited to this teacher.
                    Dim faltasProfessor As Integer = SQL.Q(BdItem.Ident, "SELECT count(PK_ProfessorFalta) FROM P_ProfessorFalta where FK_Professor = " & idProfessor & " and Aplicacao = 'InovarAlunos' and dia between '" & anoAtual & "0901' and '" & anoAtual + 1 & "0831'", SQL.EmptyParam).FirstCell(0)

                    Dim firstAulasLecionadas = aulasLecionadasProfessores.FirstCell(0)

                    'Calcular
                    Dim PercTotalRedLine As Double

                    Dim CumprimentosDePrevistasDS As New Dictionary(Of String, Double)()
                    ' Example: 27 summaries over 30 planned gives 90. With 2 absences, the red
                    ' line is 6.67, rounded to 7.
                    CumprimentosDePrevistasDS("%") = Math.Round((firstAulasLecionadas * 100) / firstTotalMomento, 2, MidpointRounding.AwayFromZero)
                    PercTotalRedLine = Math.Round((faltasProfessor * 100) / firstTotalMomento, 0, MidpointRounding.AwayFromZero)

                    If Double.IsInfinity(PercTotalRedLine) Then PercTotalRedLine = 0
                    If Double.IsNaN(PercTotalRedLine) Then PercTotalRedLine = 0
                    If Double.IsInfinity(CumprimentosDePrevistasDS("%")) Then CumprimentosDePrevistasDS("%") = 0
                    If Double.IsNaN(CumprimentosDePrevistasDS("%")) Then CumprimentosDePrevistasDS("%") = 0

                    ' This type names its percentage dictionary dSource, not dataSource.
                    Dim CumprimentosDePrevistasDB = New CumprimentoDePrevistasProfessor() With {
                        .data = Now(),
                        .percentagemRedLine = PercTotalRedLine,
                        .dSource = CumprimentosDePrevistasDS
                    }
                    ' Indexer assignment, so a repeated id would overwrite the earlier entry
                    ' rather than throw.
                    dictPrevistas(idProfessor) = CumprimentosDePrevistasDB
                End If

            Next

            ' Single write for all teachers, made only after the loop completes.
            NewModelPersistence.SerializeModel(dictPrevistas, CumprimentoDePrevistasProfessor.GenerateCumprimentosDePrevistasKey(anoLetivoAtivo.Ano))

        Catch ex As System.Exception
            ' Logged under the same Description as Run's errors, and not rethrown.
            Call New GalmelioServices.EnsinoBasico.LogService(Description, "").SetLog(ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Each string is registered twice, with the provider helpers and with the SQL helper that
    ''' SQL.Q reads. Dictionary.Item throws KeyNotFoundException for any missing BdItem, and that
    ''' stops the assignments that follow it.
    ''' </summary>
    Public Sub SetupDataConnections(ByVal connections As Dictionary(Of BdItem, String)) Implements ITaskGalmelio.SetupDataConnections
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Basico.SetDefaultConnectionString(connections.Item(BdItem.Basico))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Ident.SetDefaultConnectionString(connections.Item(BdItem.Ident))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Efa.SetDefaultConnectionString(connections.Item(BdItem.EFA))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.FModulares.SetDefaultConnectionString(connections.Item(BdItem.FormacaoModular))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Imagens.SetDefaultConnectionString(connections.Item(BdItem.Imagens))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Misi.SetDefaultConnectionString(connections.Item(BdItem.MISI))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Pessoal.SetDefaultConnectionString(connections.Item(BdItem.Pessoal))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Profissional.SetDefaultConnectionString(connections.Item(BdItem.Profissional))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Recorrente.SetDefaultConnectionString(connections.Item(BdItem.Recorrente))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Sase.SetDefaultConnectionString(connections.Item(BdItem.SASE))

        ' Only Basico and Ident are queried by this task, but all ten are set.
        SQL.SetConnectionString(BdItem.Basico, connections.Item(BdItem.Basico))
        SQL.SetConnectionString(BdItem.Ident, connections.Item(BdItem.Ident))
        SQL.SetConnectionString(BdItem.EFA, connections.Item(BdItem.EFA))
        SQL.SetConnectionString(BdItem.FormacaoModular, connections.Item(BdItem.FormacaoModular))
        SQL.SetConnectionString(BdItem.Imagens, connections.Item(BdItem.Imagens))
        SQL.SetConnectionString(BdItem.MISI, connections.Item(BdItem.MISI))
        SQL.SetConnectionString(BdItem.Pessoal, connections.Item(BdItem.Pessoal))
        SQL.SetConnectionString(BdItem.Profissional, connections.Item(BdItem.Profissional))
        SQL.SetConnectionString(BdItem.Recorrente, connections.Item(BdItem.Recorrente))
        SQL.SetConnectionString(BdItem.SASE, connections.Item(BdItem.SASE))
    End Sub

    ''' <summary>
    ''' Same text as Description.
    ''' </summary>
    ReadOnly Property TaskName As String Implements ITaskGalmelio.TaskName
        Get
            Return "Recalcular cumprimento das previstas"
        End Get
    End Property
End Class
