Imports GalmelioMais.Core
Imports GalmelioMais.Core.Extensions.Data
Imports GalmelioMais.Core.Shared

''' <summary>
''' Holds no fields, so each call to Run starts from nothing and shares no state with earlier calls.
''' </summary>
Public Class NotificaDL55

    ''' <summary>
    ''' Lists official curriculum matrices whose Fk_TipoDisciplina 3 entries hold a subject other
    ''' than the one expected for that Codigo_Interno. Codes 635 and 636 expect 202, 637 expects
    ''' 208, and 638 expects 214.
    ''' </summary>
    Public Sub Run()

        ' The three selects differ only in the Codigo_Interno filter and the excluded
        ' FK_Disciplina. UNION drops identical result rows, so a matrix repeats only when its
        ' selected columns differ. The text is fixed, with no user values in it.
        Dim queryString = "" +
           "select PK_MatrizCurricular, NomeExtenso, Codigo_Interno, Nome from C_Curso " +
           "join C_MatrizCurricular on PK_Curso = FK_Curso " +
           "join C_CorrespondenciaTipoDisciplinasSecundario on PK_MatrizCurricular = Fk_MatrizCurricular " +
           "join C_Disciplina on FK_Disciplina = PK_Disciplina" +
           " where CursoOficial = 1 and Codigo_Interno in (635, 636) and Fk_TipoDisciplina = 3 and FK_Disciplina <> 202" +
           " union " +
           "select PK_MatrizCurricular, NomeExtenso, Codigo_Interno, Nome from C_Curso" +
           " join C_MatrizCurricular on PK_Curso = FK_Curso" +
           " join C_CorrespondenciaTipoDisciplinasSecundario on PK_MatrizCurricular = Fk_MatrizCurricular" +
           " join C_Disciplina on FK_Disciplina = PK_Disciplina" +
           " where CursoOficial = 1 and Codigo_Interno = 637 and Fk_TipoDisciplina = 3 and FK_Disciplina <> 208" +
           " union" +
           " select PK_MatrizCurricular, NomeExtenso, Codigo_Interno, Nome from C_Curso" +
           " join C_MatrizCurricular on PK_Curso = FK_Curso" +
           " join C_CorrespondenciaTipoDisciplinasSecundario on PK_MatrizCurricular = Fk_MatrizCurricular" +
           " join C_Disciplina on FK_Disciplina = PK_Disciplina " +
           " where CursoOficial = 1 and Codigo_Interno = 638 and Fk_TipoDisciplina = 3 and FK_Disciplina <> 214 "

        ' The query takes no parameters, so an empty parameter set is passed, and it runs against
        ' BdItem.DB2.
        Dim dados As DataTable = SQL.Q(BdItem.DB2, queryString, SQL.EmptyParam)
        ' No matches means no e-mail is sent.
        If dados.Rows.Count = 0 Then
            Exit Sub
        End If

        ' Lines keep the order the rows came back in; the query has no ORDER BY, so the database
        ' decides that order.
        Dim lista As New List(Of String)
        For Each row As DataRow In dados.Rows
            Dim pk = row.Try("PK_MatrizCurricular", 0)
            Dim NE As String = row.Try("NomeExtenso")
            Dim CI = row.Try("Codigo_Interno", 0)
            Dim nome As String = row.Try("Nome")

            ' CStr turns the numeric values into text for concatenation. For example, pk 12 and CI
            ' 637 give "PK_MatrizCurricular: 12 | NomeExtenso: … | Codigo_Interno: 637 | Curso:
            ' …".
            lista.Add("PK_MatrizCurricular: " + CStr(pk) + " | NomeExtenso: " + NE + " | Codigo_Interno: " + CStr(CI) + " | Curso: " + nome)
        Next

        ' Lines are joined with HTML line breaks, so one matrix entry appears per line.
        Email.Send("DL55 info", String.Join("<br />", lista), Email.EMAILS.MisaRix)
    End Sub
End Class
