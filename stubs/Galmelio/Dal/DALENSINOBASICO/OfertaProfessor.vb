' Stand-in for the data-access layer's offer teacher record (M_OfertaProfessor in the Basico database).
Namespace GalmelioDal.DALENSINOBASICO

    Public Class OfertaProfessor
        Inherits SubSonic.ActiveRecord(Of OfertaProfessor)

        Public Shared ReadOnly Schema As New SubSonic.TableSchema.Table("M_OfertaProfessor", SubSonicHelper.Provider.SubsonicProviderHelpers.Basico,
            Columns.Pk_OfertaProfessor, Columns.Fk_OfertaTurno, Columns.Fk_Professor, Columns.Activo)

        Public Class Columns
            Public Const Pk_OfertaProfessor As String = "PK_OfertaProfessor"
            Public Const Fk_OfertaTurno As String = "FK_OfertaTurno"
            Public Const Fk_Professor As String = "FK_Professor"
            Public Const Activo As String = "Activo"
        End Class

        Public Shared ReadOnly Property Fk_OfertaTurnoColumn As SubSonic.TableSchema.TableColumn
            Get
                Return Schema.GetColumn(Columns.Fk_OfertaTurno)
            End Get
        End Property

    End Class

End Namespace
