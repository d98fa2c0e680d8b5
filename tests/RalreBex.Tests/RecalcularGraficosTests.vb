''' <summary>
''' The graph recalculation is checked to rebuild the warehouse of the active year only. With
''' classes in 2024 and 2023, DataWareHouse#2024 counts one class, and a school with FK_Dre 6 stores
''' Acores as true.
''' </summary>
Public Class RecalcularGraficosTests

    <Fact>
    Public Sub ResetsWareHouseOfActiveYearAndEveryResetable()
        Dim bd As New Bd()
        bd.X("insert into D_AnoLectivo (PK_AnoLectivo, Ano, Activo) values (1, 2024, 1); insert into D_Escola (PK_Escola, FK_Dre, Nif) values (1, 6, '500000000');" &
             "insert into M_Turma (PK_Turma, AnoLectivo) values (1, 2024), (2, 2023)")
        bd.Correr("RecalcularGraficos", "Run")
        Assert.Contains("""Ano"":2024,""Acores"":true,""Nif"":""500000000"",""Turmas"":1", CStr(bd.Valor("select Dados from Ficheiros where Id = 'DataWareHouse#2024'")))
        ' Once by the task itself, once through the IResetable loop.
        Assert.Equal(2L, bd.Valor("select count(*) from D_Log where Tipo = 'DataWareHouseMemoryCache' and Descricao = 'Reset 2024'"))
    End Sub

End Class
