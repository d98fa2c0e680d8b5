' Stand-in for the data-access layer's curriculum matrix record (C_MatrizCurricular in the Basico database).
Namespace GalmelioDal.DALENSINOBASICO

    Public Class MatrizCurricular
        Inherits SubSonic.ActiveRecord(Of MatrizCurricular)

        Public Shared ReadOnly Schema As New SubSonic.TableSchema.Table("C_MatrizCurricular", SubSonicHelper.Provider.SubsonicProviderHelpers.Basico,
            Columns.Pk_MatrizCurricular, Columns.Fk_Curso, Columns.Fk_Disciplina, Columns.Fk_GrupoOpcaoDisciplinar)

        Public Class Columns
            Public Const Pk_MatrizCurricular As String = "PK_MatrizCurricular"
            Public Const Fk_Curso As String = "FK_Curso"
            Public Const Fk_Disciplina As String = "FK_Disciplina"
            Public Const Fk_GrupoOpcaoDisciplinar As String = "FK_GrupoOpcaoDisciplinar"
        End Class

        Public Shared ReadOnly Property Pk_MatrizCurricularColumn As SubSonic.TableSchema.TableColumn
            Get
                Return Schema.GetColumn(Columns.Pk_MatrizCurricular)
            End Get
        End Property

    End Class

End Namespace
