' Stand-in for the framework's data-access class of table M_Turma (Basico database).
Imports GalmelioDal.SubSonicHelper.Provider
Namespace GalmelioDal.DALENSINOBASICO
    Public Class Turma
        Inherits SubSonic.ActiveRecord(Of Turma)
        Public Shared ReadOnly Schema As New SubSonic.TableSchema.Table("M_Turma", SubsonicProviderHelpers.Basico, Columns.Pk_Turma, Columns.AnoLectivo, Columns.Fk_Ano, Columns.Designacao, Columns.CreatedBy)
        Public Class Columns
            Public Const Pk_Turma As String = "PK_Turma"
            Public Const AnoLectivo As String = "AnoLectivo"
            Public Const Fk_Ano As String = "FK_Ano"
            Public Const Designacao As String = "Designacao"
            Public Const CreatedBy As String = "CreatedBy"
        End Class
        Public Sub New()
        End Sub
        Public Sub New(id As Object)
            LoadByKey(id)
        End Sub
        Public Property Designacao As String
            Get
                Return GetColumnValue(Of String)(Columns.Designacao)
            End Get
            Set(value As String)
                SetColumnValue(Columns.Designacao, value)
            End Set
        End Property
    End Class
End Namespace
