' Stand-in for the data-access layer's record of table C_Curso (Basico database).
Namespace GalmelioDal.DALENSINOBASICO

    Public Class Curso
        Inherits SubSonic.ActiveRecord(Of Curso)

        ' The first column named is the primary key.
        Public Shared ReadOnly Schema As New SubSonic.TableSchema.Table("C_Curso", SubSonicHelper.Provider.SubsonicProviderHelpers.Basico, Columns.Pk_Curso, Columns.DecretoLei, Columns.Codigo_Interno)

        Public Class Columns
            Public Const Pk_Curso As String = "PK_Curso"
            Public Const DecretoLei As String = "DecretoLei"
            Public Const Codigo_Interno As String = "Codigo_Interno"
        End Class

        Public Sub New()
        End Sub

        Public Sub New(keyID As Object)
            LoadByKey(keyID)
        End Sub

        Public Shared ReadOnly Property Pk_CursoColumn As SubSonic.TableSchema.TableColumn
            Get
                Return Schema.GetColumn(Columns.Pk_Curso)
            End Get
        End Property

        Public Property Codigo_Interno As Integer
            Get
                Return GetColumnValue(Of Integer)(Columns.Codigo_Interno)
            End Get
            Set(value As Integer)
                SetColumnValue(Columns.Codigo_Interno, value)
            End Set
        End Property

    End Class

End Namespace
