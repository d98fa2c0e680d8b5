''' <summary>
''' Log archiving is checked. D_Log rows older than 15 days move to the Log table with IP, Tipo,
''' Descricao, NomeFicheiro and CreatedBy kept, a ModifiedOn later than CreatedOn, and an empty
''' ModifiedBy. The four recent 'novo' rows stay, including the one 14 days old.
''' </summary>
Public Class SendOldLogsToArchiveDataBaseTests

    <Fact>
    Public Sub MovesRowsOlderThan15DaysInBatchesOf50()
        Dim bd As New Bd()
        ' The first row stored is a recent one, so only an ordered read finds the oldest.
        bd.X("insert into D_Log (Tipo, CreatedOn) values ('novo', datetime('now', 'localtime', '-2 days'));" &
             "with recursive n(i) as (select 1 union all select i + 1 from n where i < 120) " &
             "insert into D_Log (IP, Tipo, Descricao, NomeFicheiro, CreatedOn, CreatedBy) select '10.0.0.' || i, 'velho', 'linha ' || i, 'f.txt', datetime('now', 'localtime', '-20 days', i || ' minutes'), 'prof' from n;" &
             "insert into D_Log (Tipo, CreatedOn) values ('novo', datetime('now', 'localtime', '-14 days')), ('novo', datetime('now', 'localtime', '-1 day')), ('novo', datetime('now', 'localtime'))")
        bd.Correr("SendOldLogsToArchiveDataBase", "Run")
        ' All 120 old rows have left D_Log; only the four 'novo' rows remain.
        Assert.Equal("4 novo", bd.Valor("select count(*) || ' ' || group_concat(distinct Tipo) from D_Log"))
        ' 120 distinct IPs with the expected fields show that every old row arrived intact.
        Assert.Equal(120L, bd.Valor("select count(distinct IP) from Log where Tipo = 'velho' and Descricao like 'linha %' and NomeFicheiro = 'f.txt' and CreatedBy = 'prof' and CreatedOn < ModifiedOn and ModifiedBy = ''"))
        Assert.Equal(120L, bd.Valor("select count(*) from Log"))
    End Sub

End Class
