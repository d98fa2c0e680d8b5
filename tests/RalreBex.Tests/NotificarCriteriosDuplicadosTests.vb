''' <summary>
''' The 25000-row threshold is checked. 24999 rows send no mail but log one entry of the task's
''' type. After one more row, the call through ForceRun mails the warning about a high number of
''' criteria.
''' </summary>
Public Class NotificarCriteriosDuplicadosTests

    <Fact>
    Public Sub MailsFrom25000Rows()
        Dim bd As New Bd()
        bd.X("insert into AnosCriteriosAvaliacaoStructure (Id) with recursive c(x) as (select 1 union all select x + 1 from c where x < 24999) select x from c")
        bd.Correr("NotificarCriteriosDuplicados", "Run")
        Assert.Empty(Bd.Mails())
        Assert.Equal(1L, bd.Valor("select count(*) from D_Log where Tipo = 'd643c382-e2e9-4638-8e94-5b5ecedfafeb'"))
        bd.X("insert into AnosCriteriosAvaliacaoStructure (Id) values (25000)")
        bd.Correr("NotificarCriteriosDuplicados", "ForceRun")
        Assert.Contains("Existe um numero de critérios de avaliação elevado", Assert.Single(Bd.Mails()))
    End Sub

End Class
