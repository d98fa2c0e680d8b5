' Stand-in for the framework's messaging service: system notifications stored in table D_NotificacaoSistema (Ident database).
Imports GalmelioMais.Core
Imports GalmelioMais.Core.Shared

Namespace GalmelioServices.GLOBAL_.Mensagens

    Public Class MensagensService

        ''' <summary>
        ''' The sender of a notification raised by the system: the user, when one is given, and the name.
        ''' </summary>
        Public Shared Function CriaUtilizadorLOG(utilizador As String, nome As String) As String
            Return (utilizador & " " & nome).Trim()
        End Function

        ''' <summary>
        ''' Stores one system notification with its title, message and sender.
        ''' </summary>
        Public Sub EnviaNotificacaoSistema(titulo As String, mensagem As String, remetente As String)
            SQL.X(BdItem.Ident, "insert into D_NotificacaoSistema (Titulo, Mensagem, Remetente, CreatedOn) values (@titulo, @mensagem, @remetente, @agora)",
                  SQL.Parameter("@titulo", titulo), SQL.Parameter("@mensagem", mensagem), SQL.Parameter("@remetente", remetente), SQL.Parameter("@agora", Now))
        End Sub

    End Class

End Namespace
