' Stand-in for the framework's data-access class of table D_ActividadesNaoLectiva (Basico database).
Imports GalmelioDal.SubSonicHelper.Provider
Namespace GalmelioDal.DALENSINOBASICO
    Public Class ActividadesNaoLectiva
        Inherits SubSonic.ActiveRecord(Of ActividadesNaoLectiva)
        Public Shared ReadOnly Schema As New SubSonic.TableSchema.Table("D_ActividadesNaoLectiva", SubsonicProviderHelpers.Basico, Columns.Pk_ActividadesNaoLectiva, Columns.Actividade)
        Public Class Columns
            Public Const Pk_ActividadesNaoLectiva As String = "PK_ActividadesNaoLectiva"
            Public Const Actividade As String = "Actividade"
        End Class
        Public Sub New()
        End Sub
        Public Sub New(id As Object)
            LoadByKey(id)
        End Sub
        Public Property Actividade As String
            Get
                Return GetColumnValue(Of String)(Columns.Actividade)
            End Get
            Set(value As String)
                SetColumnValue(Columns.Actividade, value)
            End Set
        End Property
    End Class
End Namespace
