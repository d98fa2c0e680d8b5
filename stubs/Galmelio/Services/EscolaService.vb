' Stand-in for the framework's school service: the school record (DALIDENT.Escola) and its region.
Imports GalmelioDal.DALIDENT

Namespace GalmelioServices.GLOBAL_

    Public Class EscolaService

        ''' <summary>
        ''' A school of the Açores is one whose Fk_Dre is 6.
        ''' </summary>
        Public Function VerificaEscolaAcores(idEscola As Integer) As Boolean
            Return New Escola(idEscola).Fk_Dre = 6
        End Function

        Public Function Get_DadosEscola(idEscola As Integer) As Escola
            Return New Escola(idEscola)
        End Function

    End Class

End Namespace
