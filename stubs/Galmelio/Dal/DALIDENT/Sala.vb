' Stand-in for the framework's data-access class of table D_Sala (Ident database).
Imports GalmelioDal.SubSonicHelper.Provider
Namespace GalmelioDal.DALIDENT
    Public Class Sala
        Inherits SubSonic.ActiveRecord(Of Sala)
        Public Shared ReadOnly Schema As New SubSonic.TableSchema.Table("D_Sala", SubsonicProviderHelpers.Ident, Columns.Pk_Sala, Columns.Abreviatura)
        Public Class Columns
            Public Const Pk_Sala As String = "PK_Sala"
            Public Const Abreviatura As String = "Abreviatura"
        End Class
        Public Shared ReadOnly Property Pk_SalaColumn As SubSonic.TableSchema.TableColumn
            Get
                Return Schema.GetColumn(Columns.Pk_Sala)
            End Get
        End Property
    End Class
End Namespace
