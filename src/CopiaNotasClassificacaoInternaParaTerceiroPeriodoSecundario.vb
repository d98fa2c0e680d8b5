' Overwrites third-period grades with the final grade for the secondary years, guarded by a
' password check.
Imports GalmelioMais.Core

Public Class CopiaNotasClassificacaoInternaParaTerceiroPeriodoSecundario

    ''' <summary>
    ''' Returns False and changes nothing when the MD5 of pw does not equal the stored hash.
    ''' Otherwise it runs one update for anoLectivo and returns True.
    ''' </summary>
    Public Function Run(ByVal anoLectivo As Integer, ByVal pw As String) As Boolean
        If New GalmelioServices.GLOBAL_.UtilService().ToMD5(pw) <> "382fc80c20652aacabe83d6f136b3cad" Then
            Return False
        End If


        ' The positive flag is 1 when the grade exceeds 9, so NotaCF '10' gives 1 and '9' gives 0.
        ' Non-numeric or zero grades are skipped.
        GalmelioMais.Core.SQL.X([Shared].BdItem.Basico, "update M_LinhaMatriculaNotas set nota3p = NotaCF, Nota3PDescricao = NotaCF, " & _
                              "Nota3PPositiva = case when (cast(isnull(notacf, 0) as int) > 9) then 1 else 0 end from M_Turma " & _
                              "join M_Matricula on PK_Turma = FK_Turma join m_linhamatricula on PK_Matricula = fk_matricula " & _
                              "join M_LinhaMatriculaNotas on PK_LinhaMatricula = FK_LinhaMatricula " & _
                              "join M_LinhaMatriculaNotasSecundario on PK_LinhaMatriculaNota = Fk_LinhaMatriculaNotas " & _
                              "where AnoLectivo = " & anoLectivo & " " & _
                              "and fk_ano in (14, 15, 16) and isnumeric(notacf) = 1 and cast(isnull(notacf, 0) as int) <> 0")


        Return True

    End Function

End Class
