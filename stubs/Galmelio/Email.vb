' Stand-in for the framework's mail sender: System.Net.Mail with the server or pickup folder and the addresses in the host's appSettings.
Imports System.Configuration
Imports System.Net.Mail

Namespace GalmelioMais.Core

    Public Class Email

        Public Enum EMAILS
            MisaRix
            RalmeNix
            CyleRo
            EvbeDor
            Geral
            RenneRix
        End Enum

        Public Shared Sub Send(assunto As String, corpo As String, destino As EMAILS)
            Dim config = ConfigurationManager.AppSettings
            Using mensagem As New MailMessage(config("Email.De"), config("Email." & destino.ToString()), assunto, corpo)
                mensagem.IsBodyHtml = True
                mensagem.BodyEncoding = Text.Encoding.UTF8
                mensagem.SubjectEncoding = Text.Encoding.UTF8
                Using cliente As New SmtpClient()
                    If String.IsNullOrEmpty(config("Email.Pasta")) Then
                        cliente.Host = config("Email.Servidor")
                    Else
                        cliente.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory
                        cliente.PickupDirectoryLocation = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, config("Email.Pasta")))
                        IO.Directory.CreateDirectory(cliente.PickupDirectoryLocation)
                    End If
                    cliente.Send(mensagem)
                End Using
            End Using
        End Sub

    End Class

End Namespace
