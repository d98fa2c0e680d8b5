' Stand-in for the framework's data-access class of table P_Professor (Ident database).
Imports GalmelioDal.SubSonicHelper.Provider
Namespace GalmelioDal.DALIDENT
    Public Class Professor
        Inherits SubSonic.ActiveRecord(Of Professor)
        Public Shared ReadOnly Schema As New SubSonic.TableSchema.Table("P_Professor", SubsonicProviderHelpers.Ident, Columns.Pk_Professor, Columns.Nome)
        Public Class Columns
            Public Const Pk_Professor As String = "PK_Professor"
            Public Const Nome As String = "Nome"
        End Class
        Public Sub New()
        End Sub
        Public Sub New(id As Object)
            LoadByKey(id)
        End Sub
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
