' Stand-in for the data-access layer's record of table M_Turma (Basico database).
Namespace GalmelioDal.DALENSINOBASICO

    Public Class Turma
        Inherits SubSonic.ActiveRecord(Of Turma)

        ' The first column named is the primary key.
        Public Shared ReadOnly Schema As New SubSonic.TableSchema.Table("M_Turma", SubSonicHelper.Provider.SubsonicProviderHelpers.Basico, Columns.Pk_Turma, Columns.AnoLectivo, Columns.Fk_Ano, Columns.Designacao)

        Public Class Columns
            Public Const Pk_Turma As String = "PK_Turma"
            Public Const AnoLectivo As String = "AnoLectivo"
            Public Const Fk_Ano As String = "FK_Ano"
            Public Const Designacao As String = "Designacao"
        End Class

        Public Sub New()
        End Sub

        Public Shared ReadOnly Property Pk_TurmaColumn As SubSonic.TableSchema.TableColumn
            Get
                Return Schema.GetColumn(Columns.Pk_Turma)
            End Get
        End Property

    End Class

End Namespace
