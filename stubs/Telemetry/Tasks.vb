' Stand-in for the client of the analytics service (not to be had): each event, with its messages, is appended as one JSON line to the file named by appSettings "Telemetry.Ficheiro".
Imports System.Configuration
Imports ServiceStack

Namespace i9.Telemetry

    Public Class Tasks

        Public Sub Send(evento As String, mensagens As IEnumerable(Of KeenIO.IAmTaskMessage))
            Dim ficheiro = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ConfigurationManager.AppSettings("Telemetry.Ficheiro")))
            Dim linha = New With {
                .Evento = evento,
                .Data = Now.ToString("yyyy-MM-dd HH:mm:ss"),
                .Mensagens = mensagens.Select(Function(m) New With {m.NIF, m.NomeEscola}).ToList()
            }.ToJson()
            IO.File.AppendAllText(ficheiro, linha & Environment.NewLine)
        End Sub

    End Class

End Namespace

Namespace i9.Telemetry.KeenIO

    Public Interface IAmTaskMessage
        Property NIF As String
        Property NomeEscola As String
    End Interface

End Namespace
