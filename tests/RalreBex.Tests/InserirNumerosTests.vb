''' <summary>
''' Checks that the numbers table is filled up to 1000000, continuing from its current maximum, and
''' that the total is mailed once.
''' </summary>
Public Class InserirNumerosTests

    <Fact>
    Public Sub FillsEmptyTableToOneMillionAndMailsItOnce()
        Dim bd As New Bd()
        bd.Correr("InserirNumeros", "Run")
        Assert.Equal(1000000L, bd.Valor("select count(*) from Numbers where Number between 1 and 1000000"))
        Assert.EndsWith(vbCrLf & "1000000", Assert.Single(Bd.Mails()))
        ' A second run on a full table sends no new mail.
        bd.Correr("InserirNumeros", "Run")
        Assert.Single(Bd.Mails())
    End Sub

    <Fact>
    Public Sub ContinuesFromCurrentMaximum()
        Dim bd As New Bd()
        ' Seeds 1 to 999990, so the run must add only the last ten numbers.
        bd.X("with recursive n(i) as (select 1 union all select i + 1 from n where i < 999990) insert into Numbers select i from n")
        bd.Correr("InserirNumeros", "Run")
        Assert.Equal(1000000L, bd.Valor("select count(*) from Numbers"))
        Assert.Equal(1000000L, bd.Valor("select max(Number) from Numbers"))
        Assert.EndsWith(vbCrLf & "1000000", Assert.Single(Bd.Mails()))
    End Sub

End Class
