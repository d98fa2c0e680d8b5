' Stand-in for the data-access layer's record of table M_Matricula (Basico database).
Namespace GalmelioDal.DALENSINOBASICO

    Public Class Matricula
        Inherits SubSonic.ActiveRecord(Of Matricula)

        ' The first column named is the primary key.
        Public Shared ReadOnly Schema As New SubSonic.TableSchema.Table("M_Matricula", SubSonicHelper.Provider.SubsonicProviderHelpers.Basico, Columns.Pk_Matricula, Columns.Fk_Aluno, Columns.Fk_Turma, Columns.Fk_Nivel, Columns.ModifiedBy, Columns.ModifiedOn)

        Public Class Columns
            Public Const Pk_Matricula As String = "PK_Matricula"
            Public Const Fk_Aluno As String = "FK_Aluno"
            Public Const Fk_Turma As String = "FK_Turma"
            Public Const Fk_Nivel As String = "FK_Nivel"
            Public Const ModifiedBy As String = "ModifiedBy"
            Public Const ModifiedOn As String = "ModifiedOn"
        End Class

        Public Sub New()
        End Sub

        Public Sub New(keyID As Object)
            LoadByKey(keyID)
        End Sub

        Public Shared ReadOnly Property Fk_TurmaColumn As SubSonic.TableSchema.TableColumn
            Get
                Return Schema.GetColumn(Columns.Fk_Turma)
            End Get
        End Property

        Public Property Fk_Nivel As Integer
            Get
                Return GetColumnValue(Of Integer)(Columns.Fk_Nivel)
            End Get
            Set(value As Integer)
                SetColumnValue(Columns.Fk_Nivel, value)
            End Set
        End Property

    End Class

End Namespace
