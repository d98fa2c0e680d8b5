' Stand-in for the framework's data-access class of table A_SumarioFaltaApoioIndividual (Basico database).
Imports GalmelioDal.SubSonicHelper.Provider
Namespace GalmelioDal.DALENSINOBASICO
    Public Class SumarioFaltaApoioIndividual
        Inherits SubSonic.ActiveRecord(Of SumarioFaltaApoioIndividual)
        Public Shared ReadOnly Schema As New SubSonic.TableSchema.Table("A_SumarioFaltaApoioIndividual", SubsonicProviderHelpers.Basico, Columns.Pk_SumarioFaltaApoioIndividual, Columns.Fk_Aluno, Columns.Fk_Disciplina, Columns.DataFalta, Columns.HoraInicio, Columns.HoraTermo, Columns.Fk_SumarioApoio, Columns.ModifiedBy, Columns.ModifiedOn)
        Public Class Columns
            Public Const Pk_SumarioFaltaApoioIndividual As String = "PK_SumarioFaltaApoioIndividual"
            Public Const Fk_Aluno As String = "FK_Aluno"
            Public Const Fk_Disciplina As String = "FK_Disciplina"
            Public Const DataFalta As String = "DataFalta"
            Public Const HoraInicio As String = "HoraInicio"
            Public Const HoraTermo As String = "HoraTermo"
            Public Const Fk_SumarioApoio As String = "FK_SumarioApoio"
            Public Const ModifiedBy As String = "ModifiedBy"
            Public Const ModifiedOn As String = "ModifiedOn"
        End Class
    End Class
End Namespace
