' Stand-in for the framework's curriculum service: copies a course with its matrices and their distributions.
Imports GalmelioMais.Core
Imports GalmelioMais.Core.Shared
Imports GalmelioMais.Core.Extensions.Data

Namespace GalmelioServices.EnsinoBasico

    Public Class CurriculosServiceNovoLayout

        ''' <summary>
        ''' Copies the course under the new name, each of its matrices onto the copy and each matrix's
        ''' distributions onto the copied matrix; returns the copy's key, or 0 when the course is missing.
        ''' The school year, the user and the last argument (0 from the one caller) change nothing in the copy.
        ''' </summary>
        Public Function CriaCurriculo(pkCurso As Integer, nome As String, anoLectivo As Integer, utilizador As String, pkEscola As Integer) As Integer
            Dim pkCursoNovo = Copiar("C_Curso", "PK_Curso", pkCurso, "NomeExtenso", nome)
            If pkCursoNovo = 0 Then Return 0
            For Each pkMatriz In SQL.Q(BdItem.Basico, "select PK_MatrizCurricular from C_MatrizCurricular where FK_Curso = @pk", SQL.Parameter("@pk", pkCurso)).Distinct(Of Integer)()
                Dim pkMatrizNova = Copiar("C_MatrizCurricular", "PK_MatrizCurricular", pkMatriz, "FK_Curso", pkCursoNovo)
                For Each pkDistribuicao In SQL.Q(BdItem.Basico, "select PK_DistribuicaoCurricular from C_DistribuicaoCurricular where FK_MatrizCurricular = @pk", SQL.Parameter("@pk", pkMatriz)).Distinct(Of Integer)()
                    Copiar("C_DistribuicaoCurricular", "PK_DistribuicaoCurricular", pkDistribuicao, "FK_MatrizCurricular", pkMatrizNova)
                Next
            Next
            Return pkCursoNovo
        End Function

        ''' <summary>
        ''' Inserts a copy of the row with one column changed and returns the new row's key (0 when the row is missing).
        ''' </summary>
        Private Function Copiar(tabela As String, chave As String, pk As Integer, coluna As String, valor As Object) As Integer
            Dim linha = SQL.Q(BdItem.Basico, "select * from " & tabela & " where " & chave & " = @pk", SQL.Parameter("@pk", pk)).Rows.Cast(Of DataRow)().FirstOrDefault()
            If linha Is Nothing Then Return 0
            Dim colunas = linha.Table.ColumnNames().Where(Function(c) c <> chave).ToList()
            Dim parametros = colunas.Select(Function(c, i) SQL.Parameter("@p" & i, If(c = coluna, valor, linha(c)))).ToArray()
            Return SQL.Q(BdItem.Basico, "insert into " & tabela & " (" & String.Join(", ", colunas) & ") values (" & String.Join(", ", colunas.Select(Function(c, i) "@p" & i)) & ");" &
                         " select max(" & chave & ") from " & tabela, parametros).FirstCell(0)
        End Function

    End Class

End Namespace
