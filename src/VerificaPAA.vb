' Builds a text snapshot of the PAA state in the Galmelio database and emails it to the general
' list. The snapshot covers the last `Atividade` identity, the school data JSON, the newest PAA
' version and the licence row. `SetupDataConnections` must run before `Run`, because every query
' uses the Galmelio connection it sets.
Imports GalmelioMais.Core.Shared
Imports GalmelioMais.Core.Extensions
Imports GalmelioMais.Core.Extensions.Data
Imports GalmelioServices.EnsinoBasico
Imports GalmelioDal.SubSonicHelper.Provider
Imports System.Data
Imports GalmelioMais.Core

 
Public Class VerificaPAA
    Implements ITaskGalmelio

    Public ReadOnly Property Application As GalmelioMais.Core.Shared.AppItem Implements GalmelioMais.Core.Shared.ITaskGalmelio.Application
        Get
            Return AppItem.Ensino_Basico
        End Get
    End Property


    Public ReadOnly Property Description As String Implements GalmelioMais.Core.Shared.ITaskGalmelio.Description
        Get
            Return "Verificação escola usa PAA"
        End Get
    End Property

    Public Sub Run() Implements GalmelioMais.Core.Shared.ITaskGalmelio.Run
        ' A failure sends no email; its exception is logged rather than rethrown.
        Try
            Dim ultimaAtividade, json, licencas, versoes As DataTable
            ' The same id gates the run and is logged after a send, so only a completed email
            ' records the run.
            Dim idTask As String = "84b7f99e-df39-4b2d-ad90-e4350043e80f"
            Dim _log As New LogService(TaskName, "")
            If Not _log.CanRunTask(idTask) Then Return

            ' Each section is appended only when its query returns rows; the email is sent even if
            ' every section is empty.
            Dim sb As String = ""

            'Para saber se os servidores deixaram de criar licenças para o PAA
            'E por isso deixou de funcionar
            ultimaAtividade = Q(BdItem.Galmelio, "select convert(varchar(50), CurrentId) from SisoDbIdentities where EntityName = 'Atividade'")
            ' `FirstCell("")` takes the first column of the first row, with `""` as the fallback.
            If ultimaAtividade.Rows.Count > 0 Then sb += "ID_UltimaAtividade: " & ultimaAtividade.FirstCell("") & vbNewLine

            json = Q(BdItem.Galmelio, "select Json from DadosEscolaStructure")
            If json.Rows.Count > 0 Then sb += "Json dados escola: " & json.FirstCell("") & vbNewLine

            ' Sorting by version descending with `top(1)` picks the highest PAA version.
            versoes = Q(BdItem.Galmelio, "select top(1) Versao, CreatedOn from HistoricoVersoes where AppKey = 'PAA' order by Versao desc")
            If versoes.Rows.Count > 0 Then
                Dim numeroVersao As Integer = versoes.Rows(0).Try("Versao", 0)
                Dim dataCriacao As String = versoes.Rows(0).Try("CreatedOn")
                sb += "Numero versão BD: " & numeroVersao & vbCrLf
                sb += "Data versão BD: " & dataCriacao & vbCrLf
            End If

            ' With no ordering, the licence reported is whichever row the database returns first.
            licencas = Q(BdItem.Galmelio, "select LicencaValue, CreatedOn from PAA_Licenca")
            If licencas.Rows.Count > 0 Then
                Dim licenca As String = licencas.Rows(0).Try("LicencaValue")
                Dim dataCriacao As String = licencas.Rows(0).Try("CreatedOn")
                sb += "Licença: " & licenca & vbCrLf
                sb += "Data licença: " & dataCriacao & vbCrLf
            End If

            Call Email.Send(TaskName, sb, Email.EMAILS.Geral)
            _log.SetLog(idTask)
        Catch ex As Exception
            Call New LogService(TaskName, "").SetLog(ex.ToString())
        End Try
    End Sub

    Public Sub SetupDataConnections(ByVal connections As System.Collections.Generic.Dictionary(Of GalmelioMais.Core.Shared.BdItem, String)) _
    Implements GalmelioMais.Core.Shared.ITaskGalmelio.SetupDataConnections
        ' This task only uses the Galmelio connection, and both lines require that key to be
        ' present.
        SubsonicProviderHelpers.Ident.SetDefaultConnectionString(connections(BdItem.Galmelio))
        SQL.SetConnectionString(BdItem.Galmelio, connections(BdItem.Galmelio))
    End Sub

    ''' <summary>
    ''' This same text is used as the log name and as the email subject.
    ''' </summary>
    Public ReadOnly Property TaskName() As String Implements GalmelioMais.Core.Shared.ITaskGalmelio.TaskName
        Get
            Return "Verificação escola usa PAA"
        End Get
    End Property
End Class
