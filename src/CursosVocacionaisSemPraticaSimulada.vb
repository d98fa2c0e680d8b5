' Finds vocational courses that lack a complete "Prática simulada" setup, and moves vocational
' modules into a course's practice matrix. Run lists those courses for school 1 in its active
' school year and emails them as an HTML table, at most as often as LogService.CanRunTask allows.
' MoverModulosParaPraticaSimulada first makes sure the practice matrix row exists and is set up,
' then moves each module to it along with its enrolment lines, grades, teacher summaries and
' absences. The helpers share the cached practice matrix in pMatrizCurricular. They also share the
' map from old to new enrolment lines in pLinhasMatriculasVsNovas, which the absence step reads
' after the enrolment step has filled it.
Imports GalmelioDal.DALENSINOBASICO
Imports GalmelioServices
Imports GalmelioServices.EnsinoBasico.Vocacional
Imports GalmelioServices.EnsinoBasico
Imports GalmelioServices.DALDTOs
Imports GalmelioMais.Core
Imports GalmelioMais.Core.Extensions.Collections
Imports GalmelioMais.Core.Extensions.Data
Imports System.Data.SqlClient
Imports GalmelioDal.SubSonicHelper.Provider
Imports GalmelioMais.Core.Shared

Public Class CursosVocacionaisSemPraticaSimulada
    ''' <summary>
    ''' Cache for ListarMatrizPraticaSimulada. It holds the discipline-581 matrix row of the last
    ''' course asked for, or Nothing if that course had none.
    ''' </summary>
    Dim pMatrizCurricular As MatrizCurricular
    ''' <summary>
    ''' Maps an old enrolment line key to the key of the same student's enrolment line under the
    ''' practice matrix. GaranteMatriculaAosModulosDePraticaSimulada fills it and
    ''' GaranteOsModulosNasFaltas reads it. It is never cleared, so entries from earlier modules and
    ''' courses on the same instance stay.
    ''' </summary>
    Dim pLinhasMatriculasVsNovas As New Dictionary(Of Integer, Integer)

    ''' <summary>
    ''' Returns the school's vocational courses for the given year, leaving out those whose practice
    ''' setup is already complete as judged by ListarSeCursoTemPraticaSimulada.
    ''' </summary>
    Public Function ListarCursos(pkEscola As Integer, anoLectivo As Integer) As List(Of DTOCursos)
        Dim cursoSrv As New CurriculosService
        Dim utilSrv As New UtilService
        Dim turmaSrv As New TurmaServiceNovoLayout

        Dim tiposdeensino = utilSrv.GetPKsNiveisEnsino(NivelEnsino.Vocacional).ToList
        ' Drops the level keys for which VerificaNivel's result marks
        ' NivelEnsino.CodEspecializado, so those levels' courses are never listed.
        tiposdeensino.RemoveAll(Function(pk) turmaSrv.VerificaNivel(pk)(NivelEnsino.CodEspecializado))

        Dim res = cursoSrv.DaListaCursosNivelEnsino(tiposdeensino,
                                                    pkEscola,
                                                    anoLectivo)
        ' Runs one matrix query per course. An empty result means every course already has its
        ' practice setup, and Run then sends no email.
        res.RemoveAll(Function(x) ListarSeCursoTemPraticaSimulada(x.PK_Curso))
        Return res
    End Function

    ''' <summary>
    ''' The ensure steps must run in this order. The first one creates the discipline-581 matrix row
    ''' that the later steps read through ListarMatrizPraticaSimulada.
    ''' </summary>
    Public Sub MoverModulosParaPraticaSimulada(modulos As IEnumerable(Of DTOModulo), pkCurso As Integer, user As String, ip As String)
        'verificar se o curso já tem prática simulada
        GaranteDisciplinaPraticaSimuladaNoCurso(pkCurso, user, ip)
        'garante que tem alguma carga horária para ser permitido matricular
        GaranteCargaHorariaNaPraticaSimulada(pkCurso, user, ip)

        'garantir que a disciplina de Pratica simulada vai para todas as turmas
        GaranteDisciplinaPraticaSimuladaNasTurmas(pkCurso, user, ip)

        'garantir que a matriz Passe a ter o componente Prática simulada
        GaranteComponentePraticaSimulada(pkCurso, user, ip)

        'verificar que apenas existe uma ligação por curso à Prática simulada
        GaranteApenasUmaPraticaSimulada(pkCurso, user, ip)

        ' Each module below is saved into the practice matrix and then its dependent records are
        ' moved. Modules are handled one at a time, with no transaction around a module.
        Dim srvcurso As New Vocacional.CursoService

        Dim matriz = ListarMatrizPraticaSimulada(pkCurso)


        For Each modulo In modulos
            ' The old matrix and module keys are captured before the module is changed and saved.
            ' The grade, summary and absence steps need them to find the records that still point
            ' at the old location.
            Dim oldMatrizId = modulo.Fk_MatrizCurricular
            Dim oldModuloId = modulo.Pk_MatrizModuloVocacional
            modulo.Fk_MatrizCurricular = matriz.Pk_MatrizCurricular

            srvcurso.GravarModuloNaMatriz(modulo,
                                          user,
                                          ip)
            ' Read back after saving, since GravarModuloNaMatriz may give the module a different
            ' key. The summary and absence steps compare oldModuloId with this value.
            Dim moduloId = modulo.Pk_MatrizModuloVocacional
            'Ver se este modulo está nas matrículas...
            'Pelos vistos preenchido da mesma forma que os alunos de PSIMULADA
            'Os que estão também nas notas , que pertence a estes alunos de PSIMULADA

            GaranteMatriculaAosModulosDePraticaSimulada(modulo.Pk_MatrizModuloVocacional, pkCurso, user, ip)
            ' The enrolment step must come before GaranteOsModulosNasFaltas, because absences are
            ' only moved for lines recorded in pLinhasMatriculasVsNovas.
            GaranteAsNotasAosModulosDaPraticaSimulada(oldMatrizId, modulo.Pk_MatrizModuloVocacional, matriz.Pk_MatrizCurricular, user, ip)

            'professores
            GaranteOsModulosAosSumarios(oldModuloId, moduloId, oldMatrizId, modulo.Fk_MatrizCurricular, user, ip)
            'contadores de faltas
            GaranteOsModulosNasFaltas(oldModuloId, moduloId, user, ip)

        Next
    End Sub

    Public ReadOnly Property TaskID As String
        Get
            ' Fixed identifier used by LogService to track when this task last ran.
            Return "A45E7BB9-8280-45F6-94C0-3DCF256A78E9"
        End Get
    End Property

    ''' <summary>
    ''' Scheduled entry point. It checks with CanRunTask before doing any work and records the run
    ''' with SetLog only inside that check.
    ''' </summary>
    Public Sub Run()
        Dim Log = New LogService(TaskName, "")
        If Log.CanRunTask(TaskID, 15) Then
            ' Both the active school year and the course list use the fixed key 1.
            Dim anoLectivo = New AnoLectivoService().GetAnoLectivoActivo(1)
            Dim cursos = ListarCursos(1, anoLectivo)

            If cursos.Count > 0 Then
                ' Each DTOCursos becomes a table row. The table is disposed once the HTML has been
                ' built and sent.
                Using dt = cursos.ToDataTable
                    Email.Send(TaskName, dt.ToHTML(1), Email.EMAILS.CyleRo)
                End Using
            End If

            Log.SetLog(TaskID)
        End If
    End Sub

    ''' <summary>
    ''' Points every SubSonic provider and the SQL helper at the given connection strings. Each
    ''' listed BdItem key must be present, since the Dictionary indexer throws KeyNotFoundException
    ''' for a missing key. BdItem.Formacao feeds the FModulares provider.
    ''' </summary>
    Public Sub SetupDataConnections(connections As Dictionary(Of BdItem, String))
        SubsonicProviderHelpers.Basico.SetDefaultConnectionString(connections(BdItem.Basico))
        SubsonicProviderHelpers.Ident.SetDefaultConnectionString(connections(BdItem.Ident))
        SubsonicProviderHelpers.Efa.SetDefaultConnectionString(connections(BdItem.Efa))
        SubsonicProviderHelpers.FModulares.SetDefaultConnectionString(connections(BdItem.Formacao))
        SubsonicProviderHelpers.Imagens.SetDefaultConnectionString(connections(BdItem.Imagens))
        SubsonicProviderHelpers.Misi.SetDefaultConnectionString(connections(BdItem.Misi))
        SubsonicProviderHelpers.Pessoal.SetDefaultConnectionString(connections(BdItem.Pessoal))
        SubsonicProviderHelpers.Profissional.SetDefaultConnectionString(connections(BdItem.Profissional))
        SubsonicProviderHelpers.Recorrente.SetDefaultConnectionString(connections(BdItem.Recorrente))
        SubsonicProviderHelpers.Sase.SetDefaultConnectionString(connections(BdItem.Sase))

        SQL.SetConnectionString(BdItem.Basico, connections(BdItem.Basico))
        SQL.SetConnectionString(BdItem.Ident, connections(BdItem.Ident))
        SQL.SetConnectionString(BdItem.Efa, connections(BdItem.Efa))
        SQL.SetConnectionString(BdItem.Formacao, connections(BdItem.Formacao))
        SQL.SetConnectionString(BdItem.Imagens, connections(BdItem.Imagens))
        SQL.SetConnectionString(BdItem.Misi, connections(BdItem.Misi))
        SQL.SetConnectionString(BdItem.Pessoal, connections(BdItem.Pessoal))
        SQL.SetConnectionString(BdItem.Profissional, connections(BdItem.Profissional))
        SQL.SetConnectionString(BdItem.Recorrente, connections(BdItem.Recorrente))
        SQL.SetConnectionString(BdItem.Sase, connections(BdItem.Sase))
    End Sub

    Public ReadOnly Property TaskName As String
        Get
            Return "Notificar administrador de cursos vocacionais sem Prática Simulada"
        End Get
    End Property

    ''' <summary>
    ''' True only when exactly one matrix row of the course has SubCategoria "Prática simulada" and
    ''' at least one row has discipline 581. For example, two rows tagged "Prática simulada" give
    ''' False, so the course is still reported.
    ''' </summary>
    Private Function ListarSeCursoTemPraticaSimulada(pkCurso As Integer) As Boolean
        Dim allList = New MatrizCurricularCollection().Where(MatrizCurricular.Columns.Fk_Curso, pkCurso).Load

        Return allList.Where(Function(x) x.SubCategoria = "Prática simulada").Count = 1 AndAlso _
                allList.Where(Function(x) x.Fk_Disciplina = 581).Count > 0

    End Function

    ''' <summary>
    ''' Adds discipline 581 to the course under category "Vocacional", subcategory "Prática
    ''' simulada", only when no such matrix row exists. The cache stays Nothing after this, so the
    ''' next ListarMatrizPraticaSimulada call queries again and finds the new row.
    ''' </summary>
    Private Sub GaranteDisciplinaPraticaSimuladaNoCurso(pkCurso As Integer, user As String, ip As String)
        If ListarMatrizPraticaSimulada(pkCurso) Is Nothing Then
            Call New Vocacional.CursoService().GravarNovasDisciplinas({581}, pkCurso, 0, "Vocacional", "Prática simulada", False, user, ip, 0)
        End If
    End Sub

    ''' <summary>
    ''' Sets CargaHoraria to 1 on the practice matrix's distribution rows whose hours are below 0.1.
    ''' For example, 0 becomes 1 while 0.5 is left as it is. Nothing happens if the course has no
    ''' practice matrix.
    ''' </summary>
    Private Sub GaranteCargaHorariaNaPraticaSimulada(pkCurso As Integer, user As String, ip As String)
        Dim pkmatrizcurricular = ListarMatrizPraticaSimulada(pkCurso)
        If pkmatrizcurricular IsNot Nothing Then
            SQL.X(BdItem.Basico,
                  "update " + Tables.DistribuicaoCurricular +
                  " set " + {DistribuicaoCurricular.Columns.CargaHoraria + " = 1",
                             DistribuicaoCurricular.Columns.ModifiedBy + " = @user",
                             DistribuicaoCurricular.Columns.ModifiedOn + " = getdate()"}.ToCsv +
                  " where " + DistribuicaoCurricular.Columns.Fk_MatrizCurricular + " = " + pkmatrizcurricular.Pk_MatrizCurricular.ToString +
                  " and " + DistribuicaoCurricular.Columns.CargaHoraria + " < 0.1",
                  SQL.Parameter(Of String)("user", UtilService.BuildBySubSonic(user, ip, 50)))
        End If
    End Sub
    ''' <summary>
    ''' Adds the practice discipline to the course's classes once for each school year in the
    ''' course's range.
    ''' </summary>
    Private Sub GaranteDisciplinaPraticaSimuladaNasTurmas(pkCurso As Integer, user As String, ip As String)
        Dim turmaSrv As New CurriculosServiceNovoLayout
        Dim cursoDal As New Curso(pkCurso)
        Dim matrizcurricular = ListarMatrizPraticaSimulada(pkCurso)

        ' A start year of 0 is treated as unset and replaced by 2013 to 2014. The change only
        ' applies within this method, since cursoDal is not saved here.
        If cursoDal.AnoLectivoInicio = 0 Then
            cursoDal.AnoLectivoInicio = 2013
            cursoDal.AnoLectivoFim = 2014
        End If
        ' An end year before the start becomes 2014, or the start year when that is later, so the
        ' loop runs at least once. For example, start 2016 and end 2015 becomes 2016 to 2016.
        If cursoDal.AnoLectivoFim < cursoDal.AnoLectivoInicio Then
            cursoDal.AnoLectivoFim = Math.Max(2014, cursoDal.AnoLectivoInicio)
        End If

        ' One call per year, inclusive of both ends. For example, 2013 to 2014 means two calls.
        For ano = cursoDal.AnoLectivoInicio To cursoDal.AnoLectivoFim
            turmaSrv.ActualizaDisciplinasTurmas(New Integer() {matrizcurricular.Pk_MatrizCurricular},
                                              ano,
                                              user,
                                              ip)
        Next

    End Sub
    ''' <summary>
    ''' Makes sure the practice matrix row itself carries category "Vocacional" and subcategory
    ''' "Prática simulada", saving only when the subcategory differs.
    ''' </summary>
    Private Sub GaranteComponentePraticaSimulada(pkCurso As Integer, user As String, ip As String)
        Dim pkmatrizcurricular = ListarMatrizPraticaSimulada(pkCurso)
        If pkmatrizcurricular.SubCategoria <> "Prática simulada" Then
            pkmatrizcurricular.Categoria = "Vocacional"
            pkmatrizcurricular.SubCategoria = "Prática simulada"
            pkmatrizcurricular.Save(UtilService.BuildBySubSonic(user, ip, 50))
        End If
    End Sub

    ''' <summary>
    ''' Any other matrix row of the same course whose subcategory contains "Prática simulada" has it
    ''' reset to "Vocacional". After this, only the chosen discipline-581 row keeps the tag, which
    ''' is what ListarSeCursoTemPraticaSimulada's count of exactly one checks.
    ''' </summary>
    Private Sub GaranteApenasUmaPraticaSimulada(pkCurso As Integer, user As String, ip As String)
        'fazer uma query que me exclui
        Dim pkMatrizCurricular = ListarMatrizPraticaSimulada(pkCurso)
        SQL.X(BdItem.Basico,
              "update " + Tables.MatrizCurricular +
              " set " + String.Join(", ", {MatrizCurricular.Columns.SubCategoria + " = @DESCRICAO_COMPONENTE_VOCACIONAL",
                         MatrizCurricular.Columns.ModifiedBy + " = @user",
                         MatrizCurricular.Columns.ModifiedOn + " = getdate()"}) +
              " where " + MatrizCurricular.Columns.Fk_Curso + " = @pkCurso" +
              " and " + MatrizCurricular.Columns.Pk_MatrizCurricular + " <> @Pk_MatrizCurricular" +
              " and " + MatrizCurricular.Columns.SubCategoria + " like @DESCRICAO_COMPONENTE_PRATICA",
              SQL.Parameter(Of String)("DESCRICAO_COMPONENTE_VOCACIONAL", "Vocacional"),
              {SQL.Parameter(Of String)("user", UtilService.BuildBySubSonic(user, ip, 50)),
               SQL.Parameter("pkCurso", pkCurso),
               SQL.Parameter("Pk_MatrizCurricular", pkMatrizCurricular.Pk_MatrizCurricular),
               SQL.Parameter(Of String)("DESCRICAO_COMPONENTE_PRATICA", "%Prática simulada%")})
    End Sub

    ''' <summary>
    ''' Returns the course's first matrix row with discipline 581. The query only runs when the
    ''' cache is empty or belongs to another course. Repeated calls for the same course return the
    ''' same object, so changes saved through it are seen by the later steps.
    ''' </summary>
    Private Function ListarMatrizPraticaSimulada(pkCurso As Integer) As MatrizCurricular
        If pMatrizCurricular Is Nothing OrElse pMatrizCurricular.Fk_Curso <> pkCurso Then
            pMatrizCurricular = DB.Select().From(MatrizCurricular.Schema).
                                            Where(MatrizCurricular.Columns.Fk_Curso).IsEqualTo(pkCurso).
                                            And(MatrizCurricular.Columns.Fk_Disciplina).IsEqualTo(581).
                                            ExecuteAsCollection(Of MatrizCurricularCollection)().FirstOrDefault
        End If
        Return pMatrizCurricular
    End Function

    ''' <summary>
    ''' Moves each module enrolment line to the same student's enrolment line whose offer belongs to
    ''' the practice matrix.
    ''' </summary>
    Private Sub GaranteMatriculaAosModulosDePraticaSimulada(pkMatrizModuloVocacional As Integer, pkCurso As Integer, user As String, ip As String)
        Dim matriz = ListarMatrizPraticaSimulada(pkCurso)

        Dim logService As New LogService(user, ip)
        ' Loaded by the module key after the module was saved, so these are the lines attached to
        ' that key.
        Dim linhasMatricula = New LinhaMatriculaModuloVocacionalCollection().
                                    Where(LinhaMatriculaModuloVocacional.Columns.Fk_MatrizModuloVocacional, pkMatrizModuloVocacional).
                                    Load
        For Each linhaMatricula In linhasMatricula
            If Not linhaMatricula.IsNew Then
                ' The record is logged before it is changed.
                logService.SetLog("98DD0908-A192-4C05-B0D1-2BCEB5C8B63A", linhaMatricula)
            End If

            Dim linhaMatriculaDal = New LinhaMatricula(linhaMatricula.Fk_LinhaMatricula)
            ' Finds the enrolment lines of the same matrícula that are joined through OfertaTurno
            ' and OfertaCurricular to the practice matrix. Only the first result row is used.
            Using dt = DB.Select(LinhaMatricula.Columns.Pk_LinhaMatricula).
                                From(LinhaMatricula.Schema).InnerJoin(OfertaTurno.Pk_OfertaTurnoColumn, LinhaMatricula.Fk_OfertaTurnoColumn).
                                InnerJoin(OfertaCurricular.Pk_OfertaCurricularColumn, OfertaTurno.Fk_OfertaCurricularColumn).
                                Where(LinhaMatricula.Columns.Fk_Matricula).IsEqualTo(linhaMatriculaDal.Fk_Matricula).And(OfertaCurricular.Columns.Fk_MatrizCurricular).IsEqualTo(matriz.Pk_MatrizCurricular).
                                ExecuteDataSet.Tables(0)


                linhaMatricula.Fk_LinhaMatricula = dt.FirstCell(Of Integer)(0)
            End Using
            ' Records the old line key and its replacement so that GaranteOsModulosNasFaltas can
            ' move absences to the same replacement.
            pLinhasMatriculasVsNovas(linhaMatriculaDal.Pk_LinhaMatricula) = linhaMatricula.Fk_LinhaMatricula


            If linhaMatricula.IsNew Then
                linhaMatricula.Fk_MatrizModuloVocacional = pkMatrizModuloVocacional
                linhaMatricula.Fk_Situacao = 1
            End If

            linhaMatricula.Save(UtilService.BuildBySubSonic(user, ip, 250))
        Next
    End Sub

    ''' <summary>
    ''' Hands the grade move from the old matrix to the new one for this module over to
    ''' AvaliacaoService.
    ''' </summary>
    Private Sub GaranteAsNotasAosModulosDaPraticaSimulada(pkMatrizCurricularAntiga As Integer, pkMatrizModuloVocacional As Integer, pkMatrizCurricularNova As Integer, user As String, ip As String)
        Dim avaliacaoSRV As New Vocacional.AvaliacaoService
        avaliacaoSRV.AlterarMatrizCurricularAoModulo(pkMatrizCurricularAntiga, pkMatrizModuloVocacional, pkMatrizCurricularNova, user, ip)
    End Sub
    ''' <summary>
    ''' Repoints each teacher summary of the old module to the new module. It matches the summary's
    ''' class and turn number against the offers of the new matrix.
    ''' </summary>
    Private Sub GaranteOsModulosAosSumarios(moduloIdAntigo As Integer, moduloIdNovo As Integer, matrizIdAntigo As Integer, matrizIdNovo As Integer, user As String, ip As String)
        Dim logService As New LogService(user, ip)
        Dim matrizAntiga = ListarDetalhesMatriz(matrizIdAntigo)
        Dim matrizNova = ListarDetalhesMatriz(matrizIdNovo)

        For Each sumarioprofessorModuloAntigo In New ProfessorSumarioCollection().Where(ProfessorSumario.Columns.Fk_MatrizModuloVocacional, moduloIdAntigo).Load
            If Not sumarioprofessorModuloAntigo.IsNew Then
                logService.SetLog("A58C0A30-2D2B-4EAF-90D8-2F36EED04DB0", sumarioprofessorModuloAntigo)
                ' The old offer is matched on discipline, offer turn and class together, which
                ' yields its turn number.
                Dim oldDefinity = matrizAntiga.FirstOrDefault(Function(x) x.DisciplinaId = sumarioprofessorModuloAntigo.Fk_Disciplina AndAlso x.OfertaTurnoId = sumarioprofessorModuloAntigo.Fk_OfertaTurno AndAlso x.TurmaId = sumarioprofessorModuloAntigo.Fk_Turma)
                If oldDefinity IsNot Nothing Then
                    ' The new offer is matched on class and turn number only, because the
                    ' discipline and offer turn differ in the new matrix. A summary with no match
                    ' at either step is left unchanged.
                    Dim newDefinity = matrizNova.FirstOrDefault(Function(x) x.TurmaId = sumarioprofessorModuloAntigo.Fk_Turma AndAlso x.Turno = oldDefinity.Turno)
                    If newDefinity IsNot Nothing Then
                        sumarioprofessorModuloAntigo.Fk_MatrizModuloVocacional = moduloIdNovo
                        sumarioprofessorModuloAntigo.Fk_Disciplina = newDefinity.DisciplinaId
                        sumarioprofessorModuloAntigo.Fk_OfertaTurno = newDefinity.OfertaTurnoId
                        sumarioprofessorModuloAntigo.Save(UtilService.BuildBySubSonic(user, ip, 50))
                    End If
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Moves absence records from the old module to the new one, together with their enrolment
    ''' line.
    ''' </summary>
    Private Sub GaranteOsModulosNasFaltas(moduloIdAntigo As Integer, moduloIdNovo As Integer, user As String, ip As String)
        Dim logService As New LogService(user, ip)
        Dim moduloNovo = New MatrizModuloVocacional(moduloIdNovo)

        For Each faltasmodulo In New MatriculaFaltumCollection().Where(MatriculaFaltum.Columns.Fk_MatrizModuloVocacional, moduloIdAntigo).Load
            ' Only absences whose enrolment line was remapped by
            ' GaranteMatriculaAosModulosDePraticaSimulada are moved. Any others stay on the old
            ' module.
            If Not faltasmodulo.IsNew AndAlso pLinhasMatriculasVsNovas.ContainsKey(faltasmodulo.Fk_LinhaMatricula) Then
                logService.SetLog("746DF96F-7D49-4F56-AEF8-C42D38979541", faltasmodulo)
                faltasmodulo.Fk_MatrizModuloVocacional = moduloIdNovo
                faltasmodulo.Fk_LinhaMatricula = pLinhasMatriculasVsNovas(faltasmodulo.Fk_LinhaMatricula)
                faltasmodulo.Save(UtilService.BuildBySubSonic(user, ip, 50))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns one row per offer turn of the matrix, with discipline, turn number, offer-turn key
    ''' and class. The column aliases must match the Matriz property names for ExecuteTypedList to
    ''' fill them.
    ''' </summary>
    Private Function ListarDetalhesMatriz(matrizId As Integer) As List(Of Matriz)
        Return DB.Select(MatrizCurricular.Fk_DisciplinaColumn.QualifiedName + " DisciplinaId",
                         OfertaTurno.NumeroColumn.QualifiedName + " Turno",
                         OfertaTurno.Pk_OfertaTurnoColumn.QualifiedName + " OfertaTurnoId",
            OfertaCurricular.Fk_TurmaColumn.QualifiedName + " TurmaId").
            From(MatrizCurricular.Schema).
            InnerJoin(OfertaCurricular.Fk_MatrizCurricularColumn, MatrizCurricular.Pk_MatrizCurricularColumn).
            InnerJoin(OfertaTurno.Fk_OfertaCurricularColumn, OfertaCurricular.Pk_OfertaCurricularColumn).
            Where(MatrizCurricular.Columns.Pk_MatrizCurricular).IsEqualTo(matrizId).
            ExecuteTypedList(Of Matriz)()
    End Function

    ''' <summary>
    ''' Row shape for ListarDetalhesMatriz, used by GaranteOsModulosAosSumarios to match old offers
    ''' to new ones.
    ''' </summary>
    Private Class Matriz
        Public Property DisciplinaId As Integer
        Public Property OfertaTurnoId As Integer
        Public Property Turno As Integer
        Public Property TurmaId As Integer
    End Class
End Class
