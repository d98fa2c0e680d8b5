' Stand-in for the data-access layer's teacher record (P_Professor in the Ident database).
Namespace GalmelioDal.DALIDENT

    Public Class Professor
        Inherits SubSonic.ActiveRecord(Of Professor)

        Public Shared ReadOnly Schema As New SubSonic.TableSchema.Table("P_Professor", SubSonicHelper.Provider.SubsonicProviderHelpers.Ident, Columns.Pk_Professor, Columns.Nome)

        Public Class Columns
            Public Const Pk_Professor As String = "PK_Professor"
            Public Const Nome As String = "Nome"
        End Class

    End Class

End Namespace
