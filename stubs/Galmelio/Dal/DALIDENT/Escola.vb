' Stand-in for the data-access layer's school record (D_Escola in the Ident database).
Namespace GalmelioDal.DALIDENT

    Public Class Escola
        Inherits SubSonic.ActiveRecord(Of Escola)

        Public Shared ReadOnly Schema As New SubSonic.TableSchema.Table("D_Escola", SubSonicHelper.Provider.SubsonicProviderHelpers.Ident,
            Columns.Pk_Escola, Columns.Fk_Dre, Columns.Nif, Columns.NomeEscola, Columns.CodigoEscola)

        Public Class Columns
            Public Const Pk_Escola As String = "PK_Escola"
            Public Const Fk_Dre As String = "FK_Dre"
            Public Const Nif As String = "Nif"
            Public Const NomeEscola As String = "NomeEscola"
            Public Const CodigoEscola As String = "CodigoEscola"
        End Class

        Public Sub New()
        End Sub

        Public Sub New(keyID As Object)
            LoadByKey(keyID)
        End Sub

        Public ReadOnly Property Fk_Dre As Integer
            Get
                Return GetColumnValue(Of Integer)(Columns.Fk_Dre)
            End Get
        End Property

        Public ReadOnly Property Nif As String
            Get
                Return GetColumnValue(Of String)(Columns.Nif)
            End Get
        End Property

        Public ReadOnly Property NomeEscola As String
            Get
                Return GetColumnValue(Of String)(Columns.NomeEscola)
            End Get
        End Property

        Public ReadOnly Property CodigoEscola As String
            Get
                Return GetColumnValue(Of String)(Columns.CodigoEscola)
            End Get
        End Property

    End Class

End Namespace
