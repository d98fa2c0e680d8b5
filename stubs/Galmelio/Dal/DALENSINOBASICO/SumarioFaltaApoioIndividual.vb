' Stand-in for the framework's data-access class of table A_SumarioFaltaApoioIndividual (Basico database).
Imports GalmelioDal.SubSonicHelper.Provider
Namespace GalmelioDal.DALENSINOBASICO
    Public Class SumarioFaltaApoioIndividual
        Inherits SubSonic.ActiveRecord(Of SumarioFaltaApoioIndividual)
        Public Shared ReadOnly Schema As New SubSonic.TableSchema.Table("A_SumarioFaltaApoioIndividual", SubsonicProviderHelpers.Basico, Columns.Pk_SumarioFaltaApoioIndividual, Columns.DataFalta, Columns.Fk_SumarioApoio)
        Public Class Columns
            Public Const Pk_SumarioFaltaApoioIndividual As String = "PK_SumarioFaltaApoioIndividual"
            Public Const DataFalta As String = "DataFalta"
            Public Const Fk_SumarioApoio As String = "FK_SumarioApoio"
        End Class
    End Class
End Namespace
