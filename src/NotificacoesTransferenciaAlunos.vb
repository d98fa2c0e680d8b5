' Asks a remote SOAP service how many student files are waiting for this school and, when there is
' at least one, sends a system notification whose wording depends on that count. Run does the
' whole job. Connection setup registers only the Ident database, where the school record is read.
Imports GalmelioMais.Core.Shared
Imports GalmelioMais.Core.Extensions
Imports System.Linq
Imports GalmelioServices.GLOBAL_.Mensagens

Public Class NotificacoesTransferenciaAlunos
    Implements GalmelioMais.Core.Shared.ITaskGalmelio

    Public ReadOnly Property Application As GalmelioMais.Core.Shared.AppItem Implements GalmelioMais.Core.Shared.ITaskGalmelio.Application
        Get
            Return AppItem.EnsinoBasico
        End Get
    End Property

    Public ReadOnly Property Description As String Implements GalmelioMais.Core.Shared.ITaskGalmelio.Description
        Get
            Return "Notificação Transferências"
        End Get
    End Property

    Public Sub Run() Implements GalmelioMais.Core.Shared.ITaskGalmelio.Run
        Dim ws As New GalmelioServices.GalmelioMaisWS.TransferenciaNaNuvem.GalmelioWebServiceSoapClient()
        ' The endpoint address is set in code, so any address in the client's configuration is not
        ' used.
        ws.Endpoint.Address = New System.ServiceModel.EndpointAddress("https://services.example/TransferirAlunos/transferwebservice.asmx")

        ' The school is always the Escola record with key 1, and its CodigoEscola is what the
        ' service receives.
        Dim escola As New GalmelioDal.DALIDENT.Escola(1)
        Dim files = ws.GetListOfStudentFileNamesToCallingSchool(escola.CodigoEscola)
        ' The client is closed as soon as the list arrives; after that only the list's Count is
        ' used.
        ws.Close()

        Dim titulo = ""
        Dim mensagem = ""
        ' Zero leaves titulo and mensagem empty, one gets the singular text and more than one the
        ' plural, both stamped with the current date and time; for example, 3 files gives "Existem
        ' 3 alunos disponíveis…".
        Select Case files.Count
            Case 0
            Case 1
                titulo = "Nova transferência de aluno"
                mensagem = "Existe 1 aluno disponível para transferência a " & Now.To_ddmmyyyyhhmmss() & "."

            Case > 1
                titulo = "Novas transferências de alunos"
                mensagem = "Existem " & files.Count & " alunos disponíveis para transferência a " & Now.To_ddmmyyyyhhmmss() & "."

        End Select

        ' No notification is sent for an empty list, so the empty titles from Case 0 are never
        ' used.
        If files.Count <> 0 Then
            Dim mservice = New MensagensService()
            mservice.EnviaNotificacaoSistema(titulo, mensagem, MensagensService.CriaUtilizadorLOG("", TaskName))
        End If
    End Sub

    Public Sub SetupDataConnections(ByVal connections As System.Collections.Generic.Dictionary(Of GalmelioMais.Core.Shared.BdItem, String)) Implements GalmelioMais.Core.Shared.ITaskGalmelio.SetupDataConnections
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Ident.SetDefaultConnectionString(CType(connections.Item(GalmelioMais.Core.Shared.BdItem.Ident), String))

        GalmelioMais.Core.SQL.SetConnectionString(GalmelioMais.Core.Shared.BdItem.Ident, CType(connections.Item(GalmelioMais.Core.Shared.BdItem.Ident), String))
    End Sub

    ''' <summary>
    ''' Parameterless overload that copies the Ident connection string already set on the SubSonic
    ''' helper into the SQL helper, without taking a dictionary.
    ''' </summary>
    Public Sub SetupDataConnections()
        GalmelioMais.Core.SQL.SetConnectionString(GalmelioMais.Core.Shared.BdItem.Ident, GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Ident.DefaultConnectionString)
    End Sub

    Public ReadOnly Property TaskName As String Implements GalmelioMais.Core.Shared.ITaskGalmelio.TaskName
        Get
            Return "Notificação Transferências"
        End Get
    End Property
End Class
