''' <summary>
''' Checks that one run groups class keys by school year as JSON, 2023 to [1] and 2024 to [2,3], and
''' logs it under Tipo 'Filtros'.
''' </summary>
Public Class CalcularDadosParaFiltrosTests

    <Fact>
    Public Sub LogsClassesOfEachYear()
        Dim bd As New Bd()
        bd.X("insert into M_Turma (PK_Turma, AnoLectivo) values (1, 2023), (2, 2024), (3, 2024)")
        bd.Correr("CalcularDadosParaFiltros", "Run")
        Assert.Equal("{""2023"":[1],""2024"":[2,3]}", bd.Valor("select Descricao from D_Log where Tipo = 'Filtros' and CreatedBy = 'Calcular dados para a janela de filtros.'"))
    End Sub

End Class
