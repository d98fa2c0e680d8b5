' Stand-in for the framework's helpers of the basic-education services: only those the tasks call. They are a module
' in namespace EnsinoBasico.UtilService, so the tasks' qualified calls find them while a plain UtilService stays GLOBAL_'s.
Imports GalmelioDal

Namespace GalmelioServices.EnsinoBasico.UtilService

    Public Module UtilServiceEnsinoBasico

        ''' <summary>
        ''' Each teacher asked for, by key; a key with no teacher gets an empty record.
        ''' </summary>
        Public Function DaIdentProfs(pks As IEnumerable(Of Integer)) As Dictionary(Of Integer, DALIDENT.Professor)
            Return pks.Distinct().ToDictionary(Function(pk) pk, Function(pk) New DALIDENT.Professor(pk))
        End Function

        ''' <summary>
        ''' Each non-teaching activity asked for, by key; a key with no activity (0 for a lesson)
        ''' gets an empty record.
        ''' </summary>
        Public Function HashActividadesNaoLectiva(pks As IEnumerable(Of Integer)) As Dictionary(Of Integer, DALENSINOBASICO.ActividadesNaoLectiva)
            Return pks.Distinct().ToDictionary(Function(pk) pk, Function(pk) New DALENSINOBASICO.ActividadesNaoLectiva(pk))
        End Function

        ''' <summary>
        ''' The user and IP written into CreatedBy/ModifiedBy, cut to the column's length.
        ''' </summary>
        Public Function BuildBySubSonic(user As String, ip As String, tamanho As Integer) As String
            Return Left(user & " (" & ip & ")", tamanho)
        End Function

    End Module

End Namespace
