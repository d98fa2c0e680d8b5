' Stand-in for the remote transfer web service's client: lists the files waiting in a local folder (appSettings "Transferencias.Pasta"); it never calls the endpoint's address.
Imports System.Configuration
Imports System.ServiceModel

Namespace GalmelioServices.GalmelioMaisWS.TransferenciaNaNuvem

    Public Class GalmelioWebServiceSoapClient

        Public ReadOnly Property Endpoint As New Description.ServiceEndpoint(New Description.ContractDescription("GalmelioWebServiceSoap"))

        ''' <summary>
        ''' The names of the files waiting for that school, in the folder's subfolder named after its code.
        ''' </summary>
        Public Function GetListOfStudentFileNamesToCallingSchool(codigoEscola As String) As List(Of String)
            If String.IsNullOrEmpty(codigoEscola) Then Return New List(Of String)
            Dim pasta = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ConfigurationManager.AppSettings("Transferencias.Pasta"), codigoEscola)
            If Not IO.Directory.Exists(pasta) Then Return New List(Of String)
            Return IO.Directory.GetFiles(pasta).Select(Function(f) IO.Path.GetFileName(f)).ToList()
        End Function

        ''' <summary>
        ''' The stand-in opens no channel, so there is nothing to close.
        ''' </summary>
        Public Sub Close()
        End Sub

    End Class

End Namespace
