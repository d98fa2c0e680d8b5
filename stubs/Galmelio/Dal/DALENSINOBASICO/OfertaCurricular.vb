' Stand-in for the data-access layer's class offer record (M_OfertaCurricular in the Basico database).
Namespace GalmelioDal.DALENSINOBASICO

    Public Class OfertaCurricular
        Inherits SubSonic.ActiveRecord(Of OfertaCurricular)

        Public Shared ReadOnly Schema As New SubSonic.TableSchema.Table("M_OfertaCurricular", SubSonicHelper.Provider.SubsonicProviderHelpers.Basico,
            Columns.Pk_OfertaCurricular, Columns.Fk_Turma, Columns.Fk_MatrizCurricular)

        Public Class Columns
            Public Const Pk_OfertaCurricular As String = "PK_OfertaCurricular"
            Public Const Fk_Turma As String = "FK_Turma"
            Public Const Fk_MatrizCurricular As String = "FK_MatrizCurricular"
        End Class

        Public Shared ReadOnly Property Pk_OfertaCurricularColumn As SubSonic.TableSchema.TableColumn
            Get
                Return Schema.GetColumn(Columns.Pk_OfertaCurricular)
            End Get
        End Property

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
