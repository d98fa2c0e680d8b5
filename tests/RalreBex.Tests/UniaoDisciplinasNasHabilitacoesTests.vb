''' <summary>
''' Subject 220 is checked to be merged into subject 71 in third-cycle qualifications. A holder with
''' rows for both keeps the 71 row, which takes 220's grades and years wherever its own are empty or
''' null. A holder with only 220 has that row moved to 71 under its new name. The log records the
''' grades before merging and the rename.
''' </summary>
Public Class UniaoDisciplinasNasHabilitacoesTests

    <Fact>
    Public Sub MergesHolderOfBothSubjectsAndMovesEnrolledHolderOfTheFirst()
        Dim bd As New Bd()
        ' Holder 1 has rows 10 (subject 220) and 11 (subject 71); holder 2 has only row 20
        ' (subject 220).
        bd.X("insert into D_Habilitacoes3Ciclo (PK_Habilitacoes3Ciclo, FK_Aluno) values (1, 100), (2, 200);" &
             "insert into D_Habilitacoes3CicloNotas (PK_Habilitacoes3CicloNotas, FK_Habilitacoes3Ciclo, FK_Disciplina, Nota7Ano, Nota8Ano, Nota9Ano, AnoLect7Ano, AnoLect8Ano, AnoLect9Ano) values (10, 1, 220, '3', '4', '5', 2019, 2020, 2021), (11, 1, 71, '', null, '2', null, null, 2023), (20, 2, 220, '4', null, null, 2020, null, null);" &
             "insert into M_Turma (PK_Turma, AnoLectivo) values (1, 2012); insert into M_Matricula (FK_Turma, FK_Aluno, FK_Nivel) values (1, 200, 12)")
        bd.Correr("UneTICATICNasHabilitacoes1e2e3Ciclos", "Run")
        ' Row 10 is gone. Row 11 keeps its 9th-year grade 2 and takes 3 and 4 from row 10 for its
        ' empty 7th and null 8th.
        Assert.Equal("11 71 3 4 2", bd.Valor("select group_concat(PK_Habilitacoes3CicloNotas || ' ' || FK_Disciplina || ' ' || Nota7Ano || ' ' || Nota8Ano || ' ' || Nota9Ano) from D_Habilitacoes3CicloNotas where FK_Habilitacoes3Ciclo = 1"))
        ' The years follow the grades: 2019 and 2020 from row 10, and 2023 its own.
        Assert.Equal("2019 2020 2023", bd.Valor("select AnoLect7Ano || ' ' || AnoLect8Ano || ' ' || AnoLect9Ano from D_Habilitacoes3CicloNotas where PK_Habilitacoes3CicloNotas = 11"))
        Assert.Equal("71 Tecnologias de Informação e Comunicação", bd.Valor("select FK_Disciplina || ' ' || NomeDisciplina from D_Habilitacoes3CicloNotas where PK_Habilitacoes3CicloNotas = 20"))
        Dim log = CStr(bd.Valor("select Descricao from D_Log where Tipo = '23FF3F9F-5537-403A-8866-95D6D39F7D6D'"))
        Assert.Contains("PK_Habilitacoes3CicloNotas = 10 - 7Ano = 3 - 8Ano = 4 - 9Ano = 5", log)
        ' Both the empty string and null of row 11 show as nothing between the separators.
        Assert.Contains("PK_Habilitacoes3CicloNotas = 11 - 7Ano =  - 8Ano =  - 9Ano = 2", log)
        Assert.Contains("Mudou Tecnologias da Informação e da Comunicação -> PK_Habilitacoes3CicloNotas = 20", log)
    End Sub

End Class
