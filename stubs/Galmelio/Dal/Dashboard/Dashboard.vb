' Stand-in for the framework's dashboard models: each is stored as JSON in Ficheiros under the key <Name>#<year>.
Namespace GalmelioDal.Dashboard

    Public Class CumprimentoDePrevistas
        Public Property data As Date
        Public Property percentagemRedLine As Double
        Public Property dataSource As Dictionary(Of String, Double)

        Public Shared Function GenerateCumprimentosDePrevistasKey(ano As Integer) As String
            Return "CumprimentoDePrevistas#" & ano
        End Function
    End Class

    Public Class CumprimentoDePrevistasProfessor
        Public Property data As Date
        Public Property percentagemRedLine As Double
        Public Property dSource As Dictionary(Of String, Double)

        Public Shared Function GenerateCumprimentosDePrevistasKey(ano As Integer) As String
            Return "CumprimentoDePrevistasProfessor#" & ano
        End Function
    End Class

    Public Class SumariosEmFalta
        Public Property idProfessor As Integer
        Public Property professor As String
        Public Property numSumariosEmFalta As Integer

        Public Shared Function GenerateSumarioEmFaltaKey(ano As Integer) As String
            Return "SumariosEmFalta#" & ano
        End Function
    End Class

End Namespace
