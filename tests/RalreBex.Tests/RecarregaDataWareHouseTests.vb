''' <summary>
''' The warehouse reload is checked to rebuild every year already stored under a DataWareHouse# key,
''' counting that year's classes (one in 2023, two in 2024). It also stores
''' EstatisticaProfissional#2024 from PF_Turma and leaves other keys, such as SumariosEmFalta#2024,
''' unchanged.
''' </summary>
Public Class RecarregaDataWareHouseTests

    <Fact>
    Public Sub RebuildsEveryStoredYear()
        Dim bd As New Bd()
        bd.X("insert into D_Escola (PK_Escola, FK_Dre, Nif) values (1, 1, '500000000'); insert into M_Turma (PK_Turma, AnoLectivo) values (1, 2023), (2, 2024), (3, 2024);" &
             "insert into PF_Turma (PK_Turma, AnoLectivo) values (1, 2024); insert into Ficheiros (Id, Dados) values ('DataWareHouse#2023', '{}'), ('DataWareHouse#2024', '{}'), ('SumariosEmFalta#2024', '[]')")
        bd.Correr("RecarregaDataWareHouse", "Run")
        ' FK_Dre 1 gives Acores false here, where 6 gave true in the graphs test.
        Assert.Contains("""Ano"":2023,""Acores"":false,""Nif"":""500000000"",""Turmas"":1", CStr(bd.Valor("select Dados from Ficheiros where Id = 'DataWareHouse#2023'")))
        Assert.Contains("""Turmas"":2", CStr(bd.Valor("select Dados from Ficheiros where Id = 'DataWareHouse#2024'")))
        Assert.Equal("{""Turmas"":1}", bd.Valor("select Dados from Ficheiros where Id = 'EstatisticaProfissional#2024'"))
        Assert.Equal("[]", bd.Valor("select Dados from Ficheiros where Id = 'SumariosEmFalta#2024'"))
        Assert.Equal(2L, bd.Valor("select count(*) from D_Log where Descricao like 'Termina tarefa%'"))
        Assert.Equal(1L, bd.Valor("select count(*) from D_Log where Descricao = 'ClearAllWareHouses'"))
    End Sub

End Class
