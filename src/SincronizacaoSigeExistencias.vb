' Synchronizes product outflow records with the SIGE3 web service, one SASE product configuration
' at a time. Run reads the endpoint from the configuration table, checks that the service answers,
' and logs and stops if it does not; otherwise RunSinc does the work. RunSinc decides once whether
' accounting is in use, loads the products, and for each one derives a start date from its latest
' recorded outflow before calling the service's sync method. A failing product is logged and
' skipped, while any other exception in Run is logged, emailed and rethrown to the caller.
Imports GalmelioServices.SIGE3WebServiceConn.Sige3Connection
Imports System.Data.OleDb
Imports GalmelioDal
Imports GalmelioMais.Core
Imports GalmelioMais.Core.Extensions
Imports GalmelioMais.Core.Extensions.Data
Imports GalmelioMais.Core.Shared
Imports GalmelioServices
Imports GalmelioServices.Sige3ws36
Imports GalmelioServices.SASE
Imports GalmelioServices.SIGE3WebServiceConn

Public Class SincronizacaoSigeExistencias
    Public Sub Run(Utilizador As String, UtilizadorLOG As String, PBar As ProgressReporter)
        Try
            Dim EndPoit As String = GetWebServiceSige3()

            ' A blank or whitespace-only URL means synchronization is not configured, so it
            ' returns without logging anything.
            If Trim(EndPoit) = "" Then Exit Sub

            Dim SIGE = New Sige3Connection().OpenConnection(EndPoit)
            Dim Outras = New Sige3Service().CheckExisteLigacaoSige3(SIGE)
            ' Item1 says whether the service answered, and Item2 holds the detail that is appended
            ' to the logged message.
            If Not Outras.Item1 Then
                Dim msg As String = "Não foi possível Ligar ao WebService."
                msg += vbNewLine & Outras.Item2
                Call New LogsService().SaveLog("ERRO SINCRONIZAÇÃO SIGE " + Utilizador, 0, Nothing, msg, Date.Now.Year, Nothing, UtilizadorLOG)
                Exit Sub
            End If

            RunSinc(EndPoit, Utilizador, UtilizadorLOG, PBar)
        Catch ex As Exception
            Call New LogsService().SaveLog("ERRO SINCRONIZAÇÃO SIGE " + Utilizador, 0, Nothing, ex.ToString(), Date.Now.Year, Nothing, UtilizadorLOG)
            EnviaEmail(ex.ToString())
            ' The rethrow comes after logging and emailing, so the caller still sees the failure.
            Throw
        End Try
    End Sub

    Private Sub RunSinc(url As String, Utilizador As String, UtilizadorLOG As String, PBar As ProgressReporter)
        Dim logs As New LogsService()
        Dim MyService As New Sige3Service(url)
        Dim UsaContabilidade As Boolean = False
        Try
            ' If the ContaAnalitica database is unreachable or the check throws, accounting is
            ' treated as unused rather than stopping the sync.
            If Not SQL.CanConnectTo(BdItem.ContaAnalitica) Then
                UsaContabilidade = False
            Else
                UsaContabilidade = New ComunicacaoContabilidadeService().CheckUsaContabilidade
            End If
        Catch ex As Exception
            UsaContabilidade = False
        End Try

        Dim Produtos = GetProdutosSase()
        Dim count = Produtos.Count

        ' Não mostrar maximo para não mostrar a barra um pouco antes do final
        If PBar IsNot Nothing Then
            ' With 10 products the maximum is 11 while the last reported index is 10.
            PBar.SetMinMaxProgressBar(1, count + 1)
        End If

        Dim index As Integer = 1
        For Each ProdutoSase In Produtos

            Dim FromDate As DateTime = GetUltimaDataExistencias(ProdutoSase.IDProdutoConfig)
            Dim ToDate As DateTime = Now

            If PBar IsNot Nothing Then
                Dim message = "- " &
                              ProdutoSase.NomeProduto &
                              " de " & FromDate.To_ddmmyyyy_ZeroPadded &
                              " até " & ToDate.To_ddmmyyyy_ZeroPadded &
                              " (" & index & " de " & count & ")"

                PBar.ReportProgress(index, "", message)
            End If

            Try
                ' A fresh client is opened for every product, and this Try catches per-product
                ' errors so the remaining products still run.
                Dim con As Sige3ws36.SIGE3WebServiceSoapClient = New Sige3Connection().OpenConnection(url)
                ' Only the date parts are passed, so the time of day in both bounds is dropped.
                MyService.SincronizeSaidaProdutoSige3_37(ProdutoSase.IDProduto, FromDate.Date, ToDate.Date, con, Utilizador, False, UsaContabilidade, UtilizadorLOG)
            Catch ex As Exception
                logs.SaveLog("ERRO SINCRONIZAÇÃO SIGE UPDATER - PRODUTO", ProdutoSase.IDProduto, Nothing, ex.ToString(), Date.Now.Year, Nothing, UtilizadorLOG)
            End Try

            index += 1
        Next
    End Sub


    Private Function GetWebServiceSige3() As String
        ' Returns "" when there is no configuration row, which Run treats as not configured.
        Return SQL.Q(BdItem.Alunos, "SELECT Sige3WebServiceURL FROM D_Configuracao", SQL.EmptyParam).FirstCell(Of String)("")
    End Function


    Private Function GetProdutosSase() As List(Of Produto)
        Dim strSql As String
        strSql = "SELECT DISTINCT P_Produto.PK_Produto, P_ProdutoConfiguracao.PK_ProdutoConfiguracao, P_Produto.NomeProduto "
        strSql = strSql + "FROM D_Armazem INNER JOIN "
        strSql = strSql + "P_Produto INNER JOIN "
        strSql = strSql + "P_ProdutoConfiguracao ON P_Produto.PK_Produto = P_ProdutoConfiguracao.FK_Produto ON D_Armazem.FK_Setor = P_ProdutoConfiguracao.FK_Sector "
        ' Only products linked to another program and outside sector 20 are kept; DISTINCT
        ' collapses the rows from the warehouse join, leaving one row per product and
        ' configuration pair.
        strSql = strSql + "WHERE (P_Produto.FK_ProdutoOutroPrograma <> 0) AND (P_ProdutoConfiguracao.FK_Sector <> 20) "
        strSql = strSql + "ORDER BY P_Produto.NomeProduto "
        Return Produto.Map(SQL.Q(BdItem.SASE, strSql, SQL.EmptyParam))
    End Function

    Private Function GetUltimaDataExistencias(idProdutoConfig As Integer) As DateTime
        Dim tb As DataTable
        tb = SQL.Q(BdItem.SASE, "SELECT MAX(DataSaida) AS DataSaida FROM P_ProdutoSaida WHERE FK_ProdutoConfiguracao = @idProdutoConfig",
                   SQL.Parameter("idProdutoConfig", idProdutoConfig))

        ' Uses the active school year, falling back to the current year when none is active or the
        ' value is 0.
        Dim ano = SQL.Q(BdItem.SASE, "SELECT Ano FROM D_AnoLectivo WHERE (Activo <> 0)", SQL.EmptyParam).FirstCell(Of Integer)(0)
        If ano = 0 Then ano = Date.Now.Year

        ' MAX returns a single NULL row when nothing matches, so the IsDate check below normally
        ' handles the no-outflow case.
        If tb.Rows.Count = 0 Then
            Return New Date(ano, 9, 1)
        Else
            If Not IsDate(tb.Rows(0)("DataSaida")) Then
                ' With no recorded outflow, syncing starts on September 1 of the school year.
                Return New Date(ano, 9, 1)
            Else
                ' Steps back one day so the last synced day is fetched again; a latest outflow on
                ' the 10th gives a start date of the 9th.
                Return tb.Rows(0).Try(Of Date)("DataSaida", #1/1/1900#).AddDays(-1)
            End If
        End If
    End Function

    Private Sub EnviaEmail(txt As String)
        Email.Send("Relatorio erros SIGE/SASE (Sincronização Saida de Produtos)", txt)
    End Sub

    Public Structure Produto
        Public Property IDProduto As Integer
        Public Property IDProdutoConfig As Integer
        Public Property NomeProduto As String
        Public Sub New(IDProduto As Integer, IDProdutoConfig As Integer, NomeProduto As String)
            Me.IDProduto = IDProduto
            Me.IDProdutoConfig = IDProdutoConfig
            Me.NomeProduto = NomeProduto
        End Sub

        ''' <summary>
        ''' Missing or null columns become 0 or "", so one bad row still yields a Produto instead of
        ''' throwing.
        ''' </summary>
        Public Shared Function Map(dtProdutos As DataTable) As List(Of Produto)
            Dim Produtos As New List(Of Produto)
            For Each rw As DataRow In dtProdutos.Rows
                Produtos.Add(New Produto(rw.Try(Of Integer)("PK_Produto", 0), rw.Try(Of Integer)("PK_ProdutoConfiguracao", 0), rw.Try(Of String)("NomeProduto", "")))
            Next
            Return Produtos
        End Function
    End Structure
End Class
