''' <summary>
''' The PAA check mail is checked. It reports the Atividade identity, the school data JSON and the
''' newest PAA version with its date, and adds the licence only when PAA_Licenca has a row. A second
''' Run against the same database sends no further mail.
''' </summary>
Public Class VerificaPAATests

    Private Shared Function Preparar() As Bd
        Dim bd As New Bd()
        ' Only the 'Atividade' identity 4321 and PAA version 12, the latest of the PAA rows,
        ' should reach the mail. The row numbered 99 is ignored despite its higher number, since
        ' it has another AppKey.
        bd.X("insert into SisoDbIdentities (EntityName, CurrentId) values ('Outra', 9), ('Atividade', 4321); insert into DadosEscolaStructure (Json) values ('{""Nome"":""Escola A""}');" &
             "insert into HistoricoVersoes (AppKey, Versao, CreatedOn) values ('PAA', 7, '2024-03-01 10:00:00'), ('PAA', 12, '2025-05-02 11:00:00'), ('Outro', 99, '2025-01-01 00:00:00')")
        Return bd
    End Function

    <Fact>
    Public Sub MailsEachSourceOnceThenIsGated()
        Dim bd = Preparar()
        bd.X("insert into PAA_Licenca (LicencaValue, CreatedOn) values ('LIC-ABC', '2025-06-01 09:30:00')")
        bd.Correr("VerificaPAA", "Run")
        bd.Correr("VerificaPAA", "Run")
        Dim mail = Assert.Single(Bd.Mails())
        Assert.Contains("To: geral@escola.example", mail)
        Assert.Contains("ID_UltimaAtividade: 4321" & vbCrLf & "Json dados escola: {""Nome"":""Escola A""}" & vbCrLf & "Numero versão BD: 12" & vbCrLf, mail)
        ' The expected date uses the same culture-dependent Date.ToString as the mail, so the test
        ' passes under any culture.
        Assert.Contains("Data versão BD: " & New Date(2025, 5, 2, 11, 0, 0).ToString() & vbCrLf & "Licença: LIC-ABC" & vbCrLf, mail)
    End Sub

    <Fact>
    Public Sub LeavesOutLicenceWhenNone()
        Dim bd = Preparar()
        bd.Correr("VerificaPAA", "Run")
        Dim mail = Assert.Single(Bd.Mails())
        Assert.Contains("Numero versão BD: 12", mail)
        Assert.DoesNotContain("Licença", mail)
    End Sub

End Class
