' Stand-in for the data-access layer's record of table C_DistribuicaoCurricular (Basico database).
Namespace GalmelioDal.DALENSINOBASICO

    Public Class DistribuicaoCurricular
        Inherits SubSonic.ActiveRecord(Of DistribuicaoCurricular)

        ' The first column named is the primary key.
        Public Shared ReadOnly Schema As New SubSonic.TableSchema.Table("C_DistribuicaoCurricular", SubSonicHelper.Provider.SubsonicProviderHelpers.Basico, Columns.Pk_DistribuicaoCurricular, Columns.Fk_MatrizCurricular, Columns.Fk_Ano, Columns.Fk_TipoAvaliacao)

        Public Class Columns
            Public Const Pk_DistribuicaoCurricular As String = "PK_DistribuicaoCurricular"
            Public Const Fk_MatrizCurricular As String = "FK_MatrizCurricular"
            Public Const Fk_Ano As String = "FK_Ano"
            Public Const Fk_TipoAvaliacao As String = "FK_TipoAvaliacao"
        End Class

        Public Sub New()
        End Sub

        Public Sub New(keyID As Object)
            LoadByKey(keyID)
        End Sub

        Public Property Pk_DistribuicaoCurricular As Integer
            Get
                Return GetColumnValue(Of Integer)(Columns.Pk_DistribuicaoCurricular)
            End Get
            Set(value As Integer)
                SetColumnValue(Columns.Pk_DistribuicaoCurricular, value)
            End Set
        End Property

        Public Property Fk_Ano As Integer
            Get
                Return GetColumnValue(Of Integer)(Columns.Fk_Ano)
            End Get
            Set(value As Integer)
                SetColumnValue(Columns.Fk_Ano, value)
            End Set
        End Property

        Public Property Fk_TipoAvaliacao As Integer
            Get
                Return GetColumnValue(Of Integer)(Columns.Fk_TipoAvaliacao)
            End Get
            Set(value As Integer)
                SetColumnValue(Columns.Fk_TipoAvaliacao, value)
            End Set
        End Property

    End Class

    Public Class DistribuicaoCurricularCollection
        Inherits SubSonic.ActiveList(Of DistribuicaoCurricular, DistribuicaoCurricularCollection)
    End Class

End Namespace
