' Stand-in for the framework's student-card export API: writes a school year's students to one file.
Imports GalmelioMais.Core
Imports GalmelioMais.Core.Extensions.Data

Namespace GalmelioMais.Auxilio.ExportarAlunosParaCartoesJPM

    Public Class API

        Private ReadOnly _ident As String
        Private ReadOnly _basico As String

        ''' <summary>
        ''' The professional and recurrent databases are taken as the callers hand them; their
        ''' enrolments are not in the tables the tasks show, so only the basic ones are read.
        ''' </summary>
        Public Sub New(ident As String, basico As String, profissional As String, recorrente As String)
            _ident = ident
            _basico = basico
        End Sub

        ''' <summary>
        ''' Writes process number, name and class (Fk_Ano-Designacao) of each student enrolled in a
        ''' class of that year to AlunosJPM_&lt;ano&gt;.csv in the folder, creating it, and returns the file's path.
        ''' </summary>
        Public Function ListarCaminhoFicheiro(anoLectivo As Integer, pasta As String) As String
            Dim dt = SQL.Q(_basico, "select i.NumeroProcesso, i.Nome, t.FK_Ano, t.Designacao from M_Matricula m" &
                           " join M_Turma t on m.FK_Turma = t.PK_Turma" &
                           " join " & SqlServer.Servidor.NomeBd(_ident) & ".dbo.I_IdentAluno i on m.FK_Aluno = i.PK_IdentAluno" &
                           " where t.AnoLectivo = @ano order by t.FK_Ano, t.Designacao, i.NumeroProcesso", SQL.Parameter("@ano", anoLectivo))

            Dim linhas As New List(Of String) From {"NumeroProcesso;Nome;Turma"}
            For Each dr As DataRow In dt.Rows
                linhas.Add(String.Join(";", dr.Try("NumeroProcesso"), dr.Try("Nome"), dr.Try("FK_Ano") & "-" & dr.Try("Designacao")))
            Next

            IO.Directory.CreateDirectory(pasta)
            Dim caminho = IO.Path.Combine(pasta, "AlunosJPM_" & anoLectivo & ".csv")
            IO.File.WriteAllLines(caminho, linhas)
            Return caminho
        End Function

    End Class

End Namespace
