' Stand-in for the data-access layer's offer shift record (M_OfertaTurno in the Basico database).
Namespace GalmelioDal.DALENSINOBASICO

    Public Class OfertaTurno
        Inherits SubSonic.ActiveRecord(Of OfertaTurno)

        Public Shared ReadOnly Schema As New SubSonic.TableSchema.Table("M_OfertaTurno", SubSonicHelper.Provider.SubsonicProviderHelpers.Basico,
            Columns.Pk_OfertaTurno, Columns.Fk_OfertaCurricular, Columns.Numero)

        Public Class Columns
            Public Const Pk_OfertaTurno As String = "PK_OfertaTurno"
            Public Const Fk_OfertaCurricular As String = "FK_OfertaCurricular"
            Public Const Numero As String = "Numero"
        End Class

        Public Shared ReadOnly Property Pk_OfertaTurnoColumn As SubSonic.TableSchema.TableColumn
            Get
                Return Schema.GetColumn(Columns.Pk_OfertaTurno)
            End Get
        End Property

        Public Shared ReadOnly Property Fk_OfertaCurricularColumn As SubSonic.TableSchema.TableColumn
            Get
                Return Schema.GetColumn(Columns.Fk_OfertaCurricular)
            End Get
        End Property

    End Class

End Namespace
