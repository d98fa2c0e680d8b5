''' <summary>
''' Checks that Run sends no mail and writes no log, even with an SMTP host configured.
''' </summary>
Public Class NotificaGMAILSMTPTests

    <Fact>
    Public Sub PastCutoffDoesNothing()
        Dim bd As New Bd()
        bd.X("insert into D_Configuracao (Smtp) values ('smtp.escola.example')")
        bd.Correr("NotificaGMAILSMTP", "Run")
        Assert.Empty(Bd.Mails())
        Assert.Equal(0L, bd.Valor("select count(*) from D_Log"))
    End Sub

End Class
