' Stand-in for the framework's task log: table D_Log of the Basico database.
Imports GalmelioMais.Core
Imports GalmelioMais.Core.Shared

Namespace GalmelioServices.EnsinoBasico

    Public Class LogService

        Private ReadOnly _utilizador As String
        Private ReadOnly _ip As String

        Public Sub New(utilizador As String)
            Me.New(utilizador, "")
        End Sub

        Public Sub New(utilizador As String, ip As String)
            _utilizador = utilizador
            _ip = ip
        End Sub

        ''' <summary>
        ''' True while D_Log holds no row of this type.
        ''' </summary>
        Public Function CanRunTask(tipo As String) As Boolean
            Return SQL.Q(BdItem.Basico, "select count(*) from D_Log where Tipo = @tipo", SQL.Parameter("@tipo", tipo)).Rows(0)(0) = 0
        End Function

        ''' <summary>
        ''' True while D_Log holds no row of this type newer than that many days.
        ''' </summary>
        Public Function CanRunTask(tipo As String, dias As Integer) As Boolean
            Return SQL.Q(BdItem.Basico, "select count(*) from D_Log where Tipo = @tipo and CreatedOn > @desde", SQL.Parameter("@tipo", tipo), SQL.Parameter("@desde", Now.AddDays(-dias))).Rows(0)(0) = 0
        End Function

        ''' <summary>
        ''' Adds one row of this type; what is given with it goes into Descricao as text.
        ''' </summary>
        Public Sub SetLog(tipo As String, ParamArray dados() As Object)
            SQL.X(BdItem.Basico, "insert into D_Log (IP, Tipo, Descricao, CreatedOn, CreatedBy) values (@ip, @tipo, @descricao, @agora, @utilizador)",
                  SQL.Parameter("@ip", _ip), SQL.Parameter("@tipo", tipo), SQL.Parameter("@descricao", String.Join(vbCrLf, dados.Select(AddressOf Texto))),
                  SQL.Parameter("@agora", Now), SQL.Parameter("@utilizador", _utilizador))
        End Sub

        Private Shared Function Texto(dado As Object) As String
            If TypeOf dado Is DataTable Then
                Dim dt = DirectCast(dado, DataTable)
                Return String.Join(vbCrLf, {String.Join(";", dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))}.Concat(
                                   dt.Rows.Cast(Of DataRow).Select(Function(r) String.Join(";", r.ItemArray))))
            End If
            Return Convert.ToString(dado)
        End Function

    End Class

End Namespace
