''' <summary>
''' Checks that a wrong password makes Run return False and leaves the grades as they were.
''' </summary>
Public Class CopiaNotasClassificacaoInternaParaTerceiroPeriodoSecundarioTests

    <Fact>
    Public Sub WrongPasswordReturnsFalseAndChangesNothing()
        Dim bd As New Bd()
        ' A year 14 class of 2020 with Nota3P '12' and a different NotaCF '15', so any change to
        ' Nota3P would show.
        bd.X("insert into M_Turma (PK_Turma, AnoLectivo, FK_Ano) values (1, 2020, 14); insert into M_Matricula (PK_Matricula, FK_Turma) values (1, 1); insert into M_LinhaMatricula (PK_LinhaMatricula, FK_Matricula, FK_OfertaTurno) values (1, 1, 1);" &
             "insert into M_LinhaMatriculaNotas (PK_LinhaMatriculaNota, FK_LinhaMatricula, Nota3P) values (1, 1, '12'); insert into M_LinhaMatriculaNotasSecundario (Fk_LinhaMatriculaNotas, NotaCF) values (1, '15')")
        Assert.False(bd.Correr("CopiaNotasClassificacaoInternaParaTerceiroPeriodoSecundario", "Run", 2020, "errada"))
        Assert.Equal("12", bd.Valor("select Nota3P from M_LinhaMatriculaNotas"))
    End Sub

End Class
