' Stand-in for the data-access layer's class record (M_Turma in the Basico database) and its list.
Namespace GalmelioDal.DALENSINOBASICO

    Public Class Turma
        Inherits SubSonic.ActiveRecord(Of Turma)

        Public Shared ReadOnly Schema As New SubSonic.TableSchema.Table("M_Turma", SubSonicHelper.Provider.SubsonicProviderHelpers.Basico,
            Columns.Pk_Turma, Columns.AnoLectivo, Columns.Fk_Ano, Columns.Designacao, Columns.CreatedBy)

        Public Class Columns
            Public Const Pk_Turma As String = "PK_Turma"
            Public Const AnoLectivo As String = "AnoLectivo"
            Public Const Fk_Ano As String = "FK_Ano"
            Public Const Designacao As String = "Designacao"
            Public Const CreatedBy As String = "CreatedBy"
        End Class

        Public Sub New()
        End Sub

        Public Sub New(keyID As Object)
            LoadByKey(keyID)
        End Sub

        Public Shared ReadOnly Property Pk_TurmaColumn As SubSonic.TableSchema.TableColumn
            Get
                Return Schema.GetColumn(Columns.Pk_Turma)
            End Get
        End Property

        Public ReadOnly Property Fk_Ano As Integer
            Get
                Return GetColumnValue(Of Integer)(Columns.Fk_Ano)
            End Get
        End Property

        Public ReadOnly Property Designacao As String
            Get
                Return GetColumnValue(Of String)(Columns.Designacao)
            End Get
        End Property

    End Class

    Public Class TurmaCollection
        Inherits SubSonic.ActiveList(Of Turma, TurmaCollection)
    End Class

End Namespace
