' Stand-in for the framework's data-access class of table D_Disciplina (Basico database).
Imports GalmelioDal.SubSonicHelper.Provider
Namespace GalmelioDal.DALENSINOBASICO
    Public Class Disciplina
        Inherits SubSonic.ActiveRecord(Of Disciplina)
        Public Shared ReadOnly Schema As New SubSonic.TableSchema.Table("D_Disciplina", SubsonicProviderHelpers.Basico, Columns.Pk_Disciplina, Columns.Sigla, Columns.NomeExtenso)
        Public Class Columns
            Public Const Pk_Disciplina As String = "PK_Disciplina"
            Public Const Sigla As String = "Sigla"
            Public Const NomeExtenso As String = "NomeExtenso"
        End Class
    End Class
End Namespace
