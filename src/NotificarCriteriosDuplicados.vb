' Implements ITaskGalmelio as a check that emails when the evaluation-criteria structure table
' grows large. Its SQL calls go through the SQL helper, whose connection strings
' SetupDataConnections sets, so that setup has to come before Run. Run asks LogService whether the
' task may run for TaskID, with the value 30, then calls ForceRun and records the run. ForceRun
' skips that gate entirely and counts rows in AnosCriteriosAvaliacaoStructure, sending a mail
' titled with TaskName when the count reaches the threshold.
Imports GalmelioMais.Core
Imports GalmelioMais.Core.Shared
Imports GalmelioMais.Core.Extensions.Data
Imports GalmelioServices

Public Class NotificarCriteriosDuplicados
    Implements ITaskGalmelio

    Public ReadOnly Property Application As AppItem Implements ITaskGalmelio.Application
        Get
            Return AppItem.Basico
        End Get
    End Property

    Public ReadOnly Property Description As String Implements ITaskGalmelio.Description
        Get
            Return "Notificar critérios duplicados"
        End Get
    End Property

    ''' <summary>
    ''' This id is not part of ITaskGalmelio. It is the key LogService uses to decide and record runs.
    ''' </summary>
    Public ReadOnly Property TaskID As String
        Get
            Return "d643c382-e2e9-4638-8e94-5b5ecedfafeb"
        End Get
    End Property

    Public Sub Run() Implements ITaskGalmelio.Run
        Dim log As New EnsinoBasico.LogService(TaskID, "")
        ' When LogService refuses, neither the count nor the log write happens.
        If Not log.CanRunTask(TaskID, 30) Then Exit Sub

        ForceRun()

        ' The run is recorded only after ForceRun returns. If ForceRun throws, no log is written
        ' and the next Run can try again.
        log.SetLog(TaskID)
    End Sub

    Public Sub ForceRun()
        '--- testa o número de critérios de avaliação
        Dim query = "SELECT count(*) from AnosCriteriosAvaliacaoStructure"
        ' count(*) always yields exactly one row. The 0 passed to FirstCell is its fallback value.
        Dim numero = SQL.Q(BdItem.Ident, query, SQL.EmptyParam).FirstCell(Of Integer)(0)

        Dim escola = New GalmelioDal.DALIDENT.Escola(1)

        ' The threshold is inclusive: 25000 rows sends the mail, while 24999 does not.
        If numero >= 25000 Then
            Dim mensagem = "Existe um numero de critérios de avaliação elevado nesta escola."
            Email.Send(TaskName, mensagem, Email.EMAILS.RalmeNix)
        End If
    End Sub

    ''' <summary>
    ''' Every lookup indexes the dictionary directly, so it must hold all ten keys (Basico, Ident,
    ''' Efa, FModulares, Imagens, Misi, Pessoal, Profissional, Recorrente, SASE). A missing key
    ''' throws KeyNotFoundException before any connection after it is set.
    ''' </summary>
    Public Sub SetupDataConnections(connections As Dictionary(Of BdItem, String)) Implements ITaskGalmelio.SetupDataConnections
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Basico.SetDefaultConnectionString(connections(BdItem.Basico))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Ident.SetDefaultConnectionString(connections(BdItem.Ident))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Efa.SetDefaultConnectionString(connections(BdItem.Efa))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.FModulares.SetDefaultConnectionString(connections(BdItem.FModulares))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Imagens.SetDefaultConnectionString(connections(BdItem.Imagens))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Misi.SetDefaultConnectionString(connections(BdItem.Misi))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Pessoal.SetDefaultConnectionString(connections(BdItem.Pessoal))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Profissional.SetDefaultConnectionString(connections(BdItem.Profissional))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Recorrente.SetDefaultConnectionString(connections(BdItem.Recorrente))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Sase.SetDefaultConnectionString(connections(BdItem.SASE))

        '#### DEPRECADO APÒS USAR O SUBSONIC
        SQL.SetConnectionString(BdItem.Basico, connections(BdItem.Basico))
        SQL.SetConnectionString(BdItem.Ident, connections(BdItem.Ident))
        SQL.SetConnectionString(BdItem.Efa, connections(BdItem.Efa))
        SQL.SetConnectionString(BdItem.FModulares, connections(BdItem.FModulares))
        SQL.SetConnectionString(BdItem.Imagens, connections(BdItem.Imagens))
        SQL.SetConnectionString(BdItem.Misi, connections(BdItem.Misi))
        SQL.SetConnectionString(BdItem.Pessoal, connections(BdItem.Pessoal))
        SQL.SetConnectionString(BdItem.Profissional, connections(BdItem.Profissional))
        SQL.SetConnectionString(BdItem.Recorrente, connections(BdItem.Recorrente))
        SQL.SetConnectionString(BdItem.SASE, connections(BdItem.SASE))
    End Sub

    ''' <summary>
    ''' This returns the same text as Description, and ForceRun uses it as the email subject.
    ''' </summary>
    Public ReadOnly Property TaskName As String Implements ITaskGalmelio.TaskName
        Get
            Return "Notificar critérios duplicados"
        End Get
    End Property
End Class
