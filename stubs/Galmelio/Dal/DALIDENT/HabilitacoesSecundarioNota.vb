' Stand-in for the data-access layer's record of table D_HabilitacoesSecundarioNotas (Ident database).
Namespace GalmelioDal.DALIDENT

    Public Class HabilitacoesSecundarioNota
        Inherits SubSonic.ActiveRecord(Of HabilitacoesSecundarioNota)

        ' The first column named is the primary key.
        Public Shared ReadOnly Schema As New SubSonic.TableSchema.Table("D_HabilitacoesSecundarioNotas", SubSonicHelper.Provider.SubsonicProviderHelpers.Ident, Columns.Pk_HabilitacoesSecundarioNotas, Columns.Fk_HabilitacoesSecundario, Columns.Fk_Disciplina, Columns.Fk_GrupoOpcaoDisciplinar, Columns.Fk_TipoDisciplina, Columns.NotaFinal)

        Public Class Columns
            Public Const Pk_HabilitacoesSecundarioNotas As String = "PK_HabilitacoesSecundarioNotas"
            Public Const Fk_HabilitacoesSecundario As String = "FK_HabilitacoesSecundario"
            Public Const Fk_Disciplina As String = "FK_Disciplina"
            Public Const Fk_GrupoOpcaoDisciplinar As String = "FK_GrupoOpcaoDisciplinar"
            Public Const Fk_TipoDisciplina As String = "FK_TipoDisciplina"
            Public Const NotaFinal As String = "NotaFinal"
        End Class

        Public Sub New()
        End Sub
    End Class

End Namespace
