''' <summary>
''' Checks that the export writes only the active year's students to AlunosJPM_&lt;year&gt;.csv,
''' with the class shown as year-designation.
''' </summary>
Public Class ExportarAlunosParaCartoesJPMTests

    <Fact>
    Public Sub WritesActiveYearStudentsOnly()
        Dim bd As New Bd()
        bd.X("insert into D_AnoLectivo (Ano, Activo) values (2023, 0), (2024, 1);" &
             "insert into I_IdentAluno (PK_IdentAluno, NumeroProcesso, Nome) values (1, 1001, 'Ana Sousa'), (2, 1002, 'Bruno Lima'), (3, 900, 'Duarte Neves');" &
             "insert into M_Turma (PK_Turma, AnoLectivo, FK_Ano, Designacao) values (10, 2024, 7, 'A'), (11, 2024, 8, 'B'), (12, 2023, 6, 'C');" &
             "insert into M_Matricula (FK_Turma, FK_Aluno) values (10, 1), (11, 2), (12, 3)")
        Dim pasta = IO.Path.Combine(IO.Path.GetTempPath(), "i9")
        ' Removing the folder first ensures the file read afterwards was written by this run.
        If IO.Directory.Exists(pasta) Then IO.Directory.Delete(pasta, True)
        bd.Correr("ExportarAlunosParaCartoesJPM", "Run")
        ' Duarte Neves is left out because class 12 belongs to 2023, which is not active.
        Assert.Equal({"NumeroProcesso;Nome;Turma", "1001;Ana Sousa;7-A", "1002;Bruno Lima;8-B"}, IO.File.ReadAllLines(IO.Path.Combine(pasta, "AlunosJPM_2024.csv")))
    End Sub

End Class
