''' <summary>
''' Checks that hour texts in two tables are padded to five characters, that blank hours stay blank
''' and that one log row with the given Tipo is written.
''' </summary>
Public Class Colocar5DigitosNosCamposHoraInicioHoraTermoTests

    <Fact>
    Public Sub PadsHoursAndLeavesBlankRows()
        Dim bd As New Bd()
        ' '9:00' and ' 8:30' need padding, the leading space being dropped, while '13:45' already
        ' has five characters.
        bd.X("insert into C_AnoLectivoGrelha (PK_AnoLectivoGrelha, HoraInicio, HoraTermo) values (1, '9:00', ''), (2, '', ''); insert into M_TempoLectivoTurma (PK_TempoLectivoTurma, HoraInicio, HoraTermo) values (3, ' 8:30', '13:45')")
        bd.Correr("Colocar5DigitosNosCamposHoraInicioHoraTermo", "Run")
        Assert.Equal("09:00|", bd.Valor("select HoraInicio || '|' || HoraTermo from C_AnoLectivoGrelha where PK_AnoLectivoGrelha = 1"))
        Assert.Equal("|", bd.Valor("select HoraInicio || '|' || HoraTermo from C_AnoLectivoGrelha where PK_AnoLectivoGrelha = 2"))
        Assert.Equal("08:30|13:45", bd.Valor("select HoraInicio || '|' || HoraTermo from M_TempoLectivoTurma"))
        Assert.Equal(1L, bd.Valor("select count(*) from D_Log where Tipo = 'CE4B80E9-19B0-402E-908C-B3A4D4D5BBF5'"))
    End Sub

End Class
