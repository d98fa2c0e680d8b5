' Compares two ways of computing a student's average and emails the students whose result would
' change. Run first checks a d_log marker. It then reads the students whose
' D_HabilitacoesSecundario rows have Despacho = 1. For each student's first active record, it
' calls CalculaMediasCientificoOld and CalculaMediasCientificoNew with the same record key. A
' student is listed only when the two averages differ and the new one, scaled by ten, also differs
' from the stored MediaDeAcesso. The marker row is written at the end, so later calls skip the
' whole check.
Imports GalmelioDal
Imports GalmelioDal.DALIDENT
Imports GalmelioMais.Core
Imports GalmelioMais.Core.Shared
Imports GalmelioMais.Core.Extensions.Data
Imports GalmelioMais.Core.Extensions.Collections

''' <summary>
''' Runs at most once: a d_log row tagged with idTask marks the check as done, and every later
''' call returns straight away.
''' </summary>
Public Class NotificaMediasDiferentes
    Public Sub Run()
        ' Fixed key that is both looked up in and written to d_log.tipo; changing it makes the
        ' check run again on databases that already hold the old marker.
        Dim idTask = "a9a85567-dbef-4375-b7b6-c1df21da9196"

        ' Any marker row ends the call before any other query, so the email is not sent a second
        ' time.
        If SQL.Q(BdItem.MACROICE, $"select * from d_log where tipo = '{idTask}'", SQL.EmptyParam).Rows.Count > 0 Then Return

        ' Candidates are students with at least one row where Despacho = 1; Distinct removes
        ' students listed by several rows.
        Dim possiveis = SQL.Q(BdItem.DPM, "select FK_Aluno from D_HabilitacoesSecundario where Despacho = 1", SQL.EmptyParam).Distinct(Of Integer)()
        ' Guarding on Any also keeps the IN list built below from being empty.
        If possiveis.Any Then

            Dim serv As New GalmelioServices.GLOBAL_.UtilService
            Dim listaLinhas As New List(Of String)

            ' One query maps each candidate's key to its process number; a student with no
            ' i_identaluno row is absent from the map and later prints as 0.
            Dim numerosProcesso = SQL.Q(BdItem.DPM,
                                    "select pk_identaluno, numeroprocesso from i_identaluno where pk_identaluno in (" & String.Join(", ", possiveis.Distinct) & ")", SQL.EmptyParam).ToDictionary(Of Integer, Integer)("pk_identaluno", "numeroprocesso")

            For Each pkAluno In possiveis.Distinct
                ' Only the first active record (Activo not 0) is checked, and a student with none
                ' is skipped without a line.
                Dim hab = (DALIDENT.DB.Select().From(Tables.HabilitacoesSecundario).Where(HabilitacoesSecundario.Columns.Fk_Aluno).IsEqualTo(pkAluno).And(DALIDENT.HabilitacoesSecundario.Columns.Activo).IsNotEqualTo(0).ExecuteAsCollection(Of HabilitacoesSecundarioCollection)()).FirstOrDefault

                If hab IsNot Nothing Then
                    ' Both calls read the same grade rows, so any difference comes only from how
                    ' the bonus grade is folded in.
                    Dim MediaOld = CalculaMediasCientificoOld(hab.Pk_HabilitacoesSecundario)
                    Dim MediaNova = CalculaMediasCientificoNew(hab.Pk_HabilitacoesSecundario)
                    If MediaOld <> MediaNova Then
                        ' MediaDeAcesso is compared on a times-ten scale, using the first three
                        ' characters of MediaNova * 10, so 15.0 is compared as 150 and 14.3 as
                        ' 143. A student whose stored value already matches the new average is
                        ' left out even though the two formulas disagree.
                        If serv.CDouble(Mid(CStr(MediaNova * 10), 1, 3)) <> hab.MediaDeAcesso Then
                            listaLinhas.Add($"{numerosProcesso.Try(pkAluno, 0)}: {MediaOld.ToString} » {MediaNova.ToString}")
                        End If
                    End If
                End If
            Next

            ' All lines go into one message separated by semicolons; nothing is sent when no
            ' student qualifies.
            If listaLinhas.Any Then
                Dim corpoEmail = "Alunos com diferença nas médias: " & String.Join("; ", listaLinhas)
                Email.Send("Validação de médias", corpoEmail, Email.EMAILS.EvbeDor)
            End If
        End If
        ' Written whether or not candidates or differences were found, so later calls return at
        ' the guard; if a query or the send throws earlier, no marker is written and the next call
        ' repeats the whole check.
        SQL.Q(BdItem.MACROICE, $"insert into d_log (tipo) values ('{idTask}')", SQL.EmptyParam)
    End Sub

    ''' <summary>
    ''' Averages the best grades of 10 or more per discipline type and needs at least nine counted
    ''' subjects. The discipline-1006 grade is added as one extra subject only when that raises the
    ''' result.
    ''' </summary>
    Function CalculaMediasCientificoOld(ByVal pkHabilitacao As Integer) As Double
        Dim serv As New GalmelioServices.GLOBAL_.UtilService

        ' Type 6 is folded into type 5 both in the selected column and in the sort. Rows are
        ' ordered by type and then by highest grade first, so the per-type caps in the loop keep
        ' each type's best grades.
        Dim dt As DataTable = DALIDENT.DB.Select(HabilitacoesSecundarioNota.Columns.Fk_Disciplina, HabilitacoesSecundarioNota.Columns.Fk_GrupoOpcaoDisciplinar, "CASE WHEN (" & HabilitacoesSecundarioNota.Columns.Fk_TipoDisciplina & ") = 6 THEN 5 ELSE " & HabilitacoesSecundarioNota.Columns.Fk_TipoDisciplina & " END AS " & HabilitacoesSecundarioNota.Columns.Fk_TipoDisciplina, HabilitacoesSecundarioNota.Columns.NotaFinal) _
           .From(HabilitacoesSecundarioNota.Schema) _
           .Where(HabilitacoesSecundarioNota.Columns.Fk_HabilitacoesSecundario).IsEqualTo(pkHabilitacao) _
           .OrderAsc("CASE WHEN (" & HabilitacoesSecundarioNota.Columns.Fk_TipoDisciplina & ") = 6 THEN 5 ELSE " & HabilitacoesSecundarioNota.Columns.Fk_TipoDisciplina & " END") _
           .OrderDesc(HabilitacoesSecundarioNota.Columns.NotaFinal).ExecuteDataSet.Tables(0)

        Dim contadorImportantes As Integer = 0

        Dim contadorPortugueses As Integer = 0 '1 *
        Dim contadorLinguas As Integer = 0 '2
        Dim contadorHistoria As Integer = 0 '3
        Dim contadorMatematica As Integer = 0 '4
        Dim contadorFisicaQuimica As Integer = 0 '5
        Dim contadorMaior As Integer = 0

        Dim CFMNS As Boolean = False

        Dim contadorNotas As Integer = 0
        Dim BonusMedia As Integer = 0

        For Each l As DataRow In dt.Rows
            Dim fkdisciplina As Integer = l.Try(HabilitacoesSecundarioNota.Columns.Fk_Disciplina, 0)
            Dim fkgrupo As Integer = l.Try(HabilitacoesSecundarioNota.Columns.Fk_GrupoOpcaoDisciplinar, 0)
            Dim fktipodisc As Integer = l.Try(HabilitacoesSecundarioNota.Columns.Fk_TipoDisciplina, 0)
            Dim notafinal As Double = serv.CDouble(l.Try(HabilitacoesSecundarioNota.Columns.NotaFinal))

            ' Grades below 10 are ignored entirely: they count for no subject and cannot set the
            ' bonus.
            If notafinal < 10 Then Continue For

            ' The bonus row also falls through to the Select Case and may count as a regular
            ' subject of its type; a later 1006 row overwrites an earlier one.
            If fkdisciplina = 1006 Then
                BonusMedia = notafinal
            End If


            Select Case fktipodisc
                Case 1
                    ' Discipline 9 of type 1 bypasses the cap of three: its grade is added here,
                    ' and it is counted as one subject after the loop.
                    If fkdisciplina = 9 AndAlso notafinal <> 0 And notafinal > 9 Then
                        contadorNotas += CInt(notafinal)
                        contadorImportantes += CInt(notafinal)
                        CFMNS = True
                        Continue For
                    End If
                    ' At most three other type-1 grades count, the highest first because of the
                    ' ordering.
                    If contadorPortugueses < 3 Then

                        contadorPortugueses += 1
                        contadorNotas += CInt(notafinal)


                        ' Discipline 20 still counts toward contadorNotas and the subject total;
                        ' only contadorImportantes and contadorMaior leave it out.
                        If fkdisciplina <> 20 Then
                            contadorImportantes += CInt(notafinal)
                            contadorMaior += 1
                        End If

                    End If

                Case 2
                    ' Types 2 and 3 keep one grade each, and types 4 and 5 (with 6) keep two each,
                    ' so at most ten subjects are counted including discipline 9.
                    If contadorLinguas < 1 Then
                        contadorLinguas += 1
                        contadorNotas += CInt(notafinal)
                        contadorImportantes += CInt(notafinal)

                    End If
                Case 3
                    If contadorHistoria < 1 Then
                        contadorHistoria += 1
                        contadorNotas += CInt(notafinal)
                        contadorImportantes += CInt(notafinal)
                    End If
                Case 4
                    If contadorMatematica < 2 Then
                        contadorMatematica += 1
                        contadorNotas += CInt(notafinal)
                        contadorImportantes += CInt(notafinal)
                    End If
                Case 5
                    If contadorFisicaQuimica < 2 Then
                        contadorFisicaQuimica += 1
                        contadorNotas += CInt(notafinal)
                        contadorImportantes += CInt(notafinal)
                    End If
            End Select
        Next

        ' Adds the discipline-9 subject once, after the cap checks, so it never takes one of the
        ' three type-1 slots.
        If CFMNS Then
            contadorPortugueses += 1
            contadorMaior += 1
        End If

        Dim contadorDisciplinas = contadorPortugueses + contadorLinguas + contadorHistoria + contadorMatematica +
                                  contadorFisicaQuimica
        Dim contadorDisciplinasSP = contadorMaior + contadorLinguas + contadorHistoria + contadorMatematica +
                                  contadorFisicaQuimica

        ' formula antiga
        'obrigador
        If contadorDisciplinas < 9 Then
            ' Fewer than nine counted subjects yields 0, which also keeps the divisions below from
            ' dividing by zero.
            Return 0
        Else
            'normal
            Dim calculoNormal = Math.Round(contadorNotas / contadorDisciplinas, 1, MidpointRounding.AwayFromZero)
            If BonusMedia > 0 Then
                ' The bonus counts as one more subject: with 150 over 10 and a bonus of 18, 168 /
                ' 11 = 15.27 rounds to 15.3, which beats 15.0 and is returned.
                Dim calculoComBonus = Math.Round((contadorNotas + BonusMedia) / (contadorDisciplinas + 1), 1, MidpointRounding.AwayFromZero)
                If calculoComBonus > calculoNormal Then
                    Return calculoComBonus
                End If
            End If
            Return calculoNormal
        End If
    End Function

    ''' <summary>
    ''' Uses the same query, selection and counting as CalculaMediasCientificoOld; only the bonus
    ''' branch differs.
    ''' </summary>
    Function CalculaMediasCientificoNew(ByVal pkHabilitacao As Integer) As Double
        Dim serv As New GalmelioServices.GLOBAL_.UtilService

        Dim dt As DataTable = DALIDENT.DB.Select(HabilitacoesSecundarioNota.Columns.Fk_Disciplina, HabilitacoesSecundarioNota.Columns.Fk_GrupoOpcaoDisciplinar, "CASE WHEN (" & HabilitacoesSecundarioNota.Columns.Fk_TipoDisciplina & ") = 6 THEN 5 ELSE " & HabilitacoesSecundarioNota.Columns.Fk_TipoDisciplina & " END AS " & HabilitacoesSecundarioNota.Columns.Fk_TipoDisciplina, HabilitacoesSecundarioNota.Columns.NotaFinal) _
           .From(HabilitacoesSecundarioNota.Schema) _
           .Where(HabilitacoesSecundarioNota.Columns.Fk_HabilitacoesSecundario).IsEqualTo(pkHabilitacao) _
           .OrderAsc("CASE WHEN (" & HabilitacoesSecundarioNota.Columns.Fk_TipoDisciplina & ") = 6 THEN 5 ELSE " & HabilitacoesSecundarioNota.Columns.Fk_TipoDisciplina & " END") _
           .OrderDesc(HabilitacoesSecundarioNota.Columns.NotaFinal).ExecuteDataSet.Tables(0)

        Dim contadorImportantes As Integer = 0

        Dim contadorPortugueses As Integer = 0 '1 *
        Dim contadorLinguas As Integer = 0 '2
        Dim contadorHistoria As Integer = 0 '3
        Dim contadorMatematica As Integer = 0 '4
        Dim contadorFisicaQuimica As Integer = 0 '5
        Dim contadorMaior As Integer = 0

        Dim CFMNS As Boolean = False

        Dim contadorNotas As Integer = 0
        Dim BonusMedia As Integer = 0

        For Each l As DataRow In dt.Rows
            Dim fkdisciplina As Integer = l.Try(HabilitacoesSecundarioNota.Columns.Fk_Disciplina, 0)
            Dim fkgrupo As Integer = l.Try(HabilitacoesSecundarioNota.Columns.Fk_GrupoOpcaoDisciplinar, 0)
            Dim fktipodisc As Integer = l.Try(HabilitacoesSecundarioNota.Columns.Fk_TipoDisciplina, 0)
            Dim notafinal As Double = serv.CDouble(l.Try(HabilitacoesSecundarioNota.Columns.NotaFinal))

            If notafinal < 10 Then Continue For

            If fkdisciplina = 1006 Then
                BonusMedia = notafinal
            End If


            Select Case fktipodisc
                Case 1
                    If fkdisciplina = 9 AndAlso notafinal <> 0 And notafinal > 9 Then
                        contadorNotas += CInt(notafinal)
                        contadorImportantes += CInt(notafinal)
                        CFMNS = True
                        Continue For
                    End If
                    If contadorPortugueses < 3 Then

                        contadorPortugueses += 1
                        contadorNotas += CInt(notafinal)


                        If fkdisciplina <> 20 Then
                            contadorImportantes += CInt(notafinal)
                            contadorMaior += 1
                        End If

                    End If

                Case 2
                    If contadorLinguas < 1 Then
                        contadorLinguas += 1
                        contadorNotas += CInt(notafinal)
                        contadorImportantes += CInt(notafinal)

                    End If
                Case 3
                    If contadorHistoria < 1 Then
                        contadorHistoria += 1
                        contadorNotas += CInt(notafinal)
                        contadorImportantes += CInt(notafinal)
                    End If
                Case 4
                    If contadorMatematica < 2 Then
                        contadorMatematica += 1
                        contadorNotas += CInt(notafinal)
                        contadorImportantes += CInt(notafinal)
                    End If
                Case 5
                    If contadorFisicaQuimica < 2 Then
                        contadorFisicaQuimica += 1
                        contadorNotas += CInt(notafinal)
                        contadorImportantes += CInt(notafinal)
                    End If
            End Select
        Next

        If CFMNS Then
            contadorPortugueses += 1
            contadorMaior += 1
        End If

        Dim contadorDisciplinas = contadorPortugueses + contadorLinguas + contadorHistoria + contadorMatematica +
                                  contadorFisicaQuimica
        Dim contadorDisciplinasSP = contadorMaior + contadorLinguas + contadorHistoria + contadorMatematica +
                                  contadorFisicaQuimica

        'obrigador
        If contadorDisciplinas < 9 Then
            Return 0
        Else
            Dim calculoNormal = Math.Round(contadorNotas / contadorDisciplinas, 1, MidpointRounding.AwayFromZero)
            If BonusMedia > 0 Then 'nova forma
                ' This Math.Round overload has no digits argument, so it rounds to a whole number:
                ' 168 / 11 gives 15.
                Dim mediaComBonus = Math.Round((contadorNotas + BonusMedia) / (contadorDisciplinas + 1), MidpointRounding.AwayFromZero)
                ' Also a whole number, e.g. 14.5 rounds away from zero to 15, while calculoNormal
                ' keeps 14.5.
                Dim mediaNormal = Math.Round((contadorNotas / contadorDisciplinas), MidpointRounding.AwayFromZero)
                ' Weights the whole-number plain average twice and the bonus average once, then
                ' rounds to one decimal. With 140 over 10 and a bonus of 20, (2 × 14 + 15) / 3 =
                ' 14.33 gives 14.3, which is above 14.0, whereas the old formula returns 14.5.
                Dim mediaAcesso = Math.Round(((mediaNormal * 2) + mediaComBonus) / 3, 1, MidpointRounding.AwayFromZero)
                ' The comparison is against the average without the bonus. In the example, 15.0 is
                ' not greater than 15.0, so 15.0 is returned instead of the old 15.3, and the
                ' student is reported unless 150 is stored.
                If mediaAcesso > calculoNormal Then
                    Return mediaAcesso
                End If
            End If
            ' Reached when there is no bonus or the weighted value does not exceed the plain
            ' average, so the bonus never lowers the result.
            Return calculoNormal
        End If
    End Function
End Class
