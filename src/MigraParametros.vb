' Rebuilds three tables that mark parameters as available (Disponivel = 1) per school year, from
' the current rows of the Basico and Ident databases. Run takes a process-wide lock, asks
' LogService whether the task may run, builds every SQL statement in memory, sends them in chunks
' of 200 and finally records the run with SetLog. Secondary parameters go to school years 14, 15
' and 16. Curriculum and evaluation parameters go to every school year of their course's teaching
' level except year 4.
Imports System.Data
Imports GalmelioMais.Core
Imports GalmelioMais.Core.Extensions.Data
Imports GalmelioMais.Core.Shared
Imports GalmelioServices.EnsinoBasico
Imports GalmelioDal.SubSonicHelper.Provider

Public Class MigraParametros
    Implements ITaskGalmelio
    ''' <summary>
    ''' Shared, so one lock serves all instances and two runs in the same process never overlap.
    ''' </summary>
    Private Shared _semaforo As New Object

    Public ReadOnly Property Application As AppItem Implements ITaskGalmelio.Application
        Get
            Return AppItem.Basico
        End Get
    End Property

    Public ReadOnly Property Description As String Implements ITaskGalmelio.Description
        Get
            Return "Migrar parametros"
        End Get
    End Property

    Public Sub Run() Implements ITaskGalmelio.Run
        SyncLock _semaforo
            ' The same GUID keys both the CanRunTask check and the SetLog call at the end, which
            ' is reached only when every chunk was sent without an exception.
            Dim GUID = "b6808051-9129-4881-b12b-459cd78a9d5c"
            Dim log As New LogService(GUID, "")
            ' When LogService refuses, Run returns from inside the SyncLock, which still releases
            ' the lock.
            If Not log.CanRunTask(GUID) Then Exit Sub


            ' The tables are emptied by the first batch, in the same call as its inserts, once
            ' every row below is known. Without this, each run would add duplicates of the rows
            ' inserted below.
            Dim batchUpdate As New List(Of String) From {"DELETE FROM C_ParametroSecundarioAnoEscolar",
                                                         "DELETE FROM C_ParametroCurriculoDisciplinaAnoEscolar",
                                                         "DELETE FROM C_ParametroAvaliacaoAnoEscolar"}

            ' Each secondary parameter yields three inserts, for years 14, 15 and 16, so 10
            ' parameters give 30 statements; 0 is the fallback passed to Try.
            Dim parametros As DataTable = Q(BdItem.Basico, "SELECT PK_ParametroSecundario FROM C_ParametroSecundario")
            For Each parametro As DataRow In parametros.Rows
                batchUpdate.Add("INSERT INTO C_ParametroSecundarioAnoEscolar (FK_Parametro, FK_AnoEscolar, Disponivel) VALUES (" & parametro.[Try]("PK_ParametroSecundario", 0) & ", 14, 1)")
                batchUpdate.Add("INSERT INTO C_ParametroSecundarioAnoEscolar (FK_Parametro, FK_AnoEscolar, Disponivel) VALUES (" & parametro.[Try]("PK_ParametroSecundario", 0) & ", 15, 1)")
                batchUpdate.Add("INSERT INTO C_ParametroSecundarioAnoEscolar (FK_Parametro, FK_AnoEscolar, Disponivel) VALUES (" & parametro.[Try]("PK_ParametroSecundario", 0) & ", 16, 1)")
            Next

            Dim anos As DataTable = Q(BdItem.Ident, "select PK_NomeAnoEscolar, FK_NivelEnsino from D_NomeAnoEscolar")

            ' Maps each FK_NivelEnsino to its school-year ids, in the order the Ident query
            ' returns them.
            Dim anosPorNivel As New Dictionary(Of Integer, List(Of Integer))

            For Each row As DataRow In anos.Rows
                Dim nivel As Integer = row.[Try]("FK_NivelEnsino", 0)
                Dim anoEscolarId As Integer = row.[Try]("PK_NomeAnoEscolar", 0)

                ' Year 4 is kept out of every level's list, so neither curriculum nor evaluation
                ' parameters get a row for it.
                If anoEscolarId <> 4 Then
                    If anosPorNivel.ContainsKey(nivel) Then
                        anosPorNivel(nivel).Add(anoEscolarId)
                    Else
                        ' The first year seen for a level starts its list; later ones are
                        ' appended.
                        anosPorNivel(nivel) = {anoEscolarId}.ToList()
                    End If
                End If
            Next

            ' Inner joins leave out any curriculum-discipline parameter whose matrix or course has
            ' no matching row, so it gets no insert.
            Dim disciplinasECursos As DataTable = Q(BdItem.Basico, "select FK_NivelEnsino, PK_ParametroCurriculoDisciplina from C_Curso join C_MatrizCurricular on PK_Curso = FK_Curso join C_ParametroCurriculoDisciplina on PK_MatrizCurricular = FK_MatrizCurricular")

            For Each row As DataRow In disciplinasECursos.Rows
                Dim parametroCurriculo As Integer = row.[Try]("PK_ParametroCurriculoDisciplina", 0)
                Dim nivelEnsinoId As Integer = row.[Try]("FK_NivelEnsino", 0)

                ' Every course's level must have at least one school year other than 4. Otherwise
                ' the indexer throws before any batch is sent, so the tables keep their rows.
                For Each id In anosPorNivel(nivelEnsinoId)
                    batchUpdate.Add("INSERT INTO C_ParametroCurriculoDisciplinaAnoEscolar (FK_Parametro, FK_AnoEscolar, Disponivel) VALUES (" & parametroCurriculo & ", " & id & ", 1)")
                Next
            Next

            ' Evaluation parameters link straight to their course; one on a level with years 5, 6
            ' and 7 yields three inserts, one per year.
            Dim parametrosAvaliacao As DataTable = Q(BdItem.Basico, "select FK_NivelEnsino, PK_ParametroAvaliacao from C_Curso join C_ParametroAvaliacao on PK_Curso = FK_Curso")

            For Each row As DataRow In parametrosAvaliacao.Rows
                Dim parametroAvaliacao As Integer = row.[Try]("PK_ParametroAvaliacao", 0)
                Dim nivelEnsinoId As Integer = row.[Try]("FK_NivelEnsino", 0)

                For Each id In anosPorNivel(nivelEnsinoId)
                    batchUpdate.Add("INSERT INTO C_ParametroAvaliacaoAnoEscolar (FK_Parametro, FK_AnoEscolar, Disponivel) VALUES (" & parametroAvaliacao & ", " & id & ", 1)")
                Next
            Next

            If batchUpdate.Any Then
                ' Statements are sent 200 at a time, joined by semicolons into one command text
                ' per X call: 450 statements go as chunks starting at 0, 200 and 400, of 200, 200
                ' and 50.
                For index = 0 To batchUpdate.Count - 1 Step 200
                    Dim updates = batchUpdate.Skip(index).Take(200)

                    X(BdItem.Basico, String.Join(";", updates))
                Next
            End If

            log.SetLog(GUID)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Same connection setup as the other tasks: each connection is stored both as the SubSonic
    ''' provider default and in SQL, and a missing dictionary key throws at its line.
    ''' </summary>
    Public Sub SetupDataConnections(connections As System.Collections.Generic.Dictionary(Of GalmelioMais.Core.Shared.BdItem, String)) Implements GalmelioMais.Core.Shared.ITaskGalmelio.SetupDataConnections
        SubsonicProviderHelpers.Basico.SetDefaultConnectionString(connections(BdItem.Basico))
        SubsonicProviderHelpers.Ident.SetDefaultConnectionString(connections(BdItem.Ident))
        SubsonicProviderHelpers.Efa.SetDefaultConnectionString(connections(BdItem.Efa))
        SubsonicProviderHelpers.FModulares.SetDefaultConnectionString(connections(BdItem.FModulares))
        SubsonicProviderHelpers.Imagens.SetDefaultConnectionString(connections(BdItem.Imagens))
        SubsonicProviderHelpers.Misi.SetDefaultConnectionString(connections(BdItem.Misi))
        SubsonicProviderHelpers.Pessoal.SetDefaultConnectionString(connections(BdItem.Pessoal))
        SubsonicProviderHelpers.Profissional.SetDefaultConnectionString(connections(BdItem.Profissional))
        SubsonicProviderHelpers.Recorrente.SetDefaultConnectionString(connections(BdItem.Recorrente))
        SubsonicProviderHelpers.Sase.SetDefaultConnectionString(connections(BdItem.Sase))
        SQL.SetConnectionString(BdItem.Basico, connections(BdItem.Basico))
        SQL.SetConnectionString(BdItem.Ident, connections(BdItem.Ident))
        SQL.SetConnectionString(BdItem.Efa, connections(BdItem.Efa))
        SQL.SetConnectionString(BdItem.FModulares, connections(BdItem.FModulares))
        SQL.SetConnectionString(BdItem.Imagens, connections(BdItem.Imagens))
        SQL.SetConnectionString(BdItem.Misi, connections(BdItem.Misi))
        SQL.SetConnectionString(BdItem.Pessoal, connections(BdItem.Pessoal))
        SQL.SetConnectionString(BdItem.Profissional, connections(BdItem.Profissional))
        SQL.SetConnectionString(BdItem.Recorrente, connections(BdItem.Recorrente))
        SQL.SetConnectionString(BdItem.Sase, connections(BdItem.Sase))
    End Sub

    Public ReadOnly Property TaskName As String Implements ITaskGalmelio.TaskName
        Get
            Return "Migrar parametros"
        End Get
    End Property
End Class
