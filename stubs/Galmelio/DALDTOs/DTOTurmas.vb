' Stand-in for the framework's class transfer object.
Namespace GalmelioServices.DALDTOs

    Public Class DTOTurmas
        Public Property PK_Turma As Integer
    End Class

End Namespace
