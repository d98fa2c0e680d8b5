' Stand-in for the data-access layer's record of table M_OfertaCurricular (Basico database).
Namespace GalmelioDal.DALENSINOBASICO

    Public Class OfertaCurricular
        Inherits SubSonic.ActiveRecord(Of OfertaCurricular)

        ' The first column named is the primary key.
        Public Shared ReadOnly Schema As New SubSonic.TableSchema.Table("M_OfertaCurricular", SubSonicHelper.Provider.SubsonicProviderHelpers.Basico, Columns.Pk_OfertaCurricular, Columns.Fk_Turma, Columns.Fk_MatrizCurricular)

        Public Class Columns
            Public Const Pk_OfertaCurricular As String = "PK_OfertaCurricular"
            Public Const Fk_Turma As String = "FK_Turma"
            Public Const Fk_MatrizCurricular As String = "FK_MatrizCurricular"
        End Class

        Public Sub New()
        End Sub

        Public Shared ReadOnly Property Fk_TurmaColumn As SubSonic.TableSchema.TableColumn
            Get
                Return Schema.GetColumn(Columns.Fk_Turma)
            End Get
        End Property

        Public Shared ReadOnly Property Fk_MatrizCurricularColumn As SubSonic.TableSchema.TableColumn
            Get
                Return Schema.GetColumn(Columns.Fk_MatrizCurricular)
            End Get
        End Property

    End Class

End Namespace
