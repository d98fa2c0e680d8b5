''' <summary>
''' Inserts two enrolments, one with FK_SituacaoDaMatricula 1 and one with 2, both dated, and runs
''' the task's Run. It then checks that the first loses its DataSituacaoDaMatricula and gets the
''' GUID string as ModifiedBy, that the second keeps its date, and that exactly one D_Log row has
''' that GUID as Tipo.
''' </summary>
Public Class ApagarDatasSituacaoSeMatriculadoTests

    <Fact>
    Public Sub ClearsDateOfEnrolledOnlyAndLogs()
        Dim bd As New Bd()
        bd.X("insert into M_Matricula (PK_Matricula, FK_SituacaoDaMatricula, DataSituacaoDaMatricula) values (1, 1, '2024-01-02 00:00:00'), (2, 2, '2024-01-02 00:00:00')")
        bd.Correr("ApagarDatasSituacaoSeMatriculado", "Run")
        Assert.True(IsDBNull(bd.Valor("select DataSituacaoDaMatricula from M_Matricula where PK_Matricula = 1")))
        Assert.Equal("52372DE3-C1D7-49FC-AC0F-ACA84E6B8677", bd.Valor("select ModifiedBy from M_Matricula where PK_Matricula = 1"))
        Assert.False(IsDBNull(bd.Valor("select DataSituacaoDaMatricula from M_Matricula where PK_Matricula = 2")))
        Assert.Equal(1L, bd.Valor("select count(*) from D_Log where Tipo = '52372DE3-C1D7-49FC-AC0F-ACA84E6B8677'"))
    End Sub

End Class
