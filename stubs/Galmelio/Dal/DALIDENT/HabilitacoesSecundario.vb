' Stand-in for the data-access layer's record of table D_HabilitacoesSecundario (Ident database).
Namespace GalmelioDal.DALIDENT

    Public Class HabilitacoesSecundario
        Inherits SubSonic.ActiveRecord(Of HabilitacoesSecundario)

        ' The first column named is the primary key.
        Public Shared ReadOnly Schema As New SubSonic.TableSchema.Table("D_HabilitacoesSecundario", SubSonicHelper.Provider.SubsonicProviderHelpers.Ident, Columns.Pk_HabilitacoesSecundario, Columns.Fk_Aluno, Columns.Activo, Columns.MediaDeAcesso)

        Public Class Columns
            Public Const Pk_HabilitacoesSecundario As String = "PK_HabilitacoesSecundario"
            Public Const Fk_Aluno As String = "FK_Aluno"
            Public Const Activo As String = "Activo"
            Public Const MediaDeAcesso As String = "MediaDeAcesso"
        End Class

        Public Sub New()
        End Sub

        Public Property Pk_HabilitacoesSecundario As Integer
            Get
                Return GetColumnValue(Of Integer)(Columns.Pk_HabilitacoesSecundario)
            End Get
            Set(value As Integer)
                SetColumnValue(Columns.Pk_HabilitacoesSecundario, value)
            End Set
        End Property

        Public Property MediaDeAcesso As Double
            Get
                Return GetColumnValue(Of Double)(Columns.MediaDeAcesso)
            End Get
            Set(value As Double)
                SetColumnValue(Columns.MediaDeAcesso, value)
            End Set
        End Property

    End Class

    Public Class HabilitacoesSecundarioCollection
        Inherits SubSonic.ActiveList(Of HabilitacoesSecundario, HabilitacoesSecundarioCollection)
    End Class

    Partial Public Class Tables
        Public Const HabilitacoesSecundario As String = "D_HabilitacoesSecundario"
    End Class

End Namespace
