''' <summary>
''' The student level is recovered from the newest MISI export. The D_ExpRegularMISILOG row with the
''' later CreatedOn holds a password-protected ZIP whose exp.xml lists students, while the older row
''' holds a single byte, so only the newer one is readable. The student matched by name and by
''' OutroDocIdent against BI, enrolled in a class created by
''' MoverTurmasPriCiclo2013ParaNovoDecretoLei, has FK_Nivel changed from 5 to 7. The unknown student
''' changes nothing.
''' </summary>
Public Class RecuperarNivelEAnoPeloFicheiroMISITests

    ''' <summary>
    ''' Builds one student's XML with name, BI and basic-education year, nested as the export
    ''' expects.
    ''' </summary>
    Private Shared Function Aluno(nome As String, bi As String, ano As Integer) As String
        Return $"<Aluno><Identificacao><Nome>{nome}</Nome><BI>{bi}</BI></Identificacao><InformacaoEscolar><EnsinoMatricula><Basico><RegularEB><AnoEB>{ano}</AnoEB></RegularEB></Basico></EnsinoMatricula></InformacaoEscolar></Aluno>"
    End Function

    <Fact>
    Public Sub WritesLevelOfKnownStudentFromNewestZippedExport()
        Dim bd As New Bd()
        Dim zip As New IO.MemoryStream()
        ' The archive is saved into the memory stream. Its bytes are then hex-encoded with the
        ' dashes removed to form a blob literal.
        Using ficheiro As New Ionic.Zip.ZipFile()
            ficheiro.Password = "ZIP_PASSWORD_PLACEHOLDER"
            ficheiro.AddEntry("exp.xml", "<InformacaoAlunos><Alunos>" & Aluno("Ana Silva", "123", 3) & Aluno("Rui Desconhecido", "999", 2) & "</Alunos></InformacaoAlunos>")
            ficheiro.Save(zip)
        End Using
        bd.X("insert into D_ExpRegularMISILOG (Momento, AnoLectivo, FicheiroXML, CreatedOn) values (0, 2013, x'00', '2014-01-01 00:00:00'), (0, 2013, x'" & BitConverter.ToString(zip.ToArray()).Replace("-", "") & "', '2014-02-01 00:00:00');" &
             "insert into I_IdentAluno (PK_IdentAluno, Nome, OutroDocIdent) values (1, 'Ana Silva', '123');" &
             "insert into M_Turma (PK_Turma, AnoLectivo, FK_Ano, CreatedBy) values (1, 2013, 5, 'MoverTurmasPriCiclo2013ParaNovoDecretoLei');" &
             "insert into M_Matricula (PK_Matricula, FK_Turma, FK_Aluno, FK_SituacaoDaMatricula, FK_Nivel) values (1, 1, 1, 1, 5)")
        ' Temp folders are listed before the run so that the check afterwards finds any new folder
        ' still holding exp.xml.
        Dim pastas = IO.Directory.GetDirectories(IO.Path.GetTempPath())
        bd.Correr("Regular.Aux.RecuperarNivelEAnoPeloFicheiroMISI", "Run")
        Assert.Empty(IO.Directory.GetDirectories(IO.Path.GetTempPath()).Except(pastas).Where(Function(p) IO.File.Exists(IO.Path.Combine(p, "exp.xml"))))
        Assert.Equal("7 20F89B3D-6A89-4CBE-8A9B-3CA4F9E2EDFB", bd.Valor("select FK_Nivel || ' ' || ModifiedBy from M_Matricula"))
        ' The run leaves two log rows of the task's type.
        Assert.Equal(2L, bd.Valor("select count(*) from D_Log where Tipo = '3C6F2B8A-F67A-407D-9064-105A5E71A9F1'"))
    End Sub

End Class
