' Stand-in for the data-access layer's curriculum matrix record (C_MatrizCurricular in the Basico database) and its list.
Namespace GalmelioDal.DALENSINOBASICO

    Public Class MatrizCurricular
        Inherits SubSonic.ActiveRecord(Of MatrizCurricular)

        ' The first column named is the primary key.
        Public Shared ReadOnly Schema As New SubSonic.TableSchema.Table("C_MatrizCurricular", SubSonicHelper.Provider.SubsonicProviderHelpers.Basico, Columns.Pk_MatrizCurricular, Columns.Fk_Curso, Columns.Fk_Disciplina, Columns.Fk_GrupoOpcaoDisciplinar, Columns.MostraDisciplinaNaPauta, Columns.DisciplinaActiva)

        Public Class Columns
            Public Const Pk_MatrizCurricular As String = "PK_MatrizCurricular"
            Public Const Fk_Curso As String = "FK_Curso"
            Public Const Fk_Disciplina As String = "FK_Disciplina"
            Public Const Fk_GrupoOpcaoDisciplinar As String = "FK_GrupoOpcaoDisciplinar"
            Public Const MostraDisciplinaNaPauta As String = "MostraDisciplinaNaPauta"
            Public Const DisciplinaActiva As String = "DisciplinaActiva"
        End Class

        Public Sub New()
        End Sub

        Public Sub New(keyID As Object)
            LoadByKey(keyID)
        End Sub

        Public Shared ReadOnly Property Pk_MatrizCurricularColumn As SubSonic.TableSchema.TableColumn
            Get
                Return Schema.GetColumn(Columns.Pk_MatrizCurricular)
            End Get
        End Property

        Public Shared ReadOnly Property Fk_CursoColumn As SubSonic.TableSchema.TableColumn
            Get
                Return Schema.GetColumn(Columns.Fk_Curso)
            End Get
        End Property

        Public Property Pk_MatrizCurricular As Integer
            Get
                Return GetColumnValue(Of Integer)(Columns.Pk_MatrizCurricular)
            End Get
            Set(value As Integer)
                SetColumnValue(Columns.Pk_MatrizCurricular, value)
            End Set
        End Property

        Public Property Fk_Disciplina As Integer
            Get
                Return GetColumnValue(Of Integer)(Columns.Fk_Disciplina)
            End Get
            Set(value As Integer)
                SetColumnValue(Columns.Fk_Disciplina, value)
            End Set
        End Property

        Public Property Fk_GrupoOpcaoDisciplinar As Integer
            Get
                Return GetColumnValue(Of Integer)(Columns.Fk_GrupoOpcaoDisciplinar)
            End Get
            Set(value As Integer)
                SetColumnValue(Columns.Fk_GrupoOpcaoDisciplinar, value)
            End Set
        End Property

        Public Property MostraDisciplinaNaPauta As Boolean
            Get
                Return GetColumnValue(Of Boolean)(Columns.MostraDisciplinaNaPauta)
            End Get
            Set(value As Boolean)
                SetColumnValue(Columns.MostraDisciplinaNaPauta, value)
            End Set
        End Property

        Public Property DisciplinaActiva As Boolean
            Get
                Return GetColumnValue(Of Boolean)(Columns.DisciplinaActiva)
            End Get
            Set(value As Boolean)
                SetColumnValue(Columns.DisciplinaActiva, value)
            End Set
        End Property

    End Class

    Public Class MatrizCurricularCollection
        Inherits SubSonic.ActiveList(Of MatrizCurricular, MatrizCurricularCollection)
    End Class

End Namespace
