' Stand-in for the framework's data-access class of table I_IdentAluno (Ident database).
Imports GalmelioDal.SubSonicHelper.Provider
Namespace GalmelioDal.DALIDENT
    Public Class IdentAluno
        Inherits SubSonic.ActiveRecord(Of IdentAluno)
        ' The first column named is the primary key.
        Public Shared ReadOnly Schema As New SubSonic.TableSchema.Table("I_IdentAluno", SubsonicProviderHelpers.Ident, Columns.Pk_IdentAluno, Columns.NumeroProcesso, Columns.Nome)
        Public Class Columns
            Public Const Pk_IdentAluno As String = "PK_IdentAluno"
            Public Const NumeroProcesso As String = "NumeroProcesso"
            Public Const Nome As String = "Nome"
        End Class
        Public Sub New()
        End Sub
        Public Sub New(id As Object)
            LoadByKey(id)
        End Sub
        Public Property NumeroProcesso As Integer
            Get
                Return GetColumnValue(Of Integer)(Columns.NumeroProcesso)
            End Get
            Set(value As Integer)
                SetColumnValue(Columns.NumeroProcesso, value)
            End Set
        End Property
        Public Property Nome As String
            Get
                Return GetColumnValue(Of String)(Columns.Nome)
            End Get
            Set(value As String)
                SetColumnValue(Columns.Nome, value)
            End Set
        End Property
    End Class
End Namespace
