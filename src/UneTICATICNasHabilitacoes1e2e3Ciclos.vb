''' <summary>
''' Run delegates to UniaoDisciplinasNasHabilitacoes.Run, passing the 220 and 71 entries for the two
''' TIC names, this class's TaskID, three flags, 2012 and 0.
''' </summary>
Public Class UneTICATICNasHabilitacoes1e2e3Ciclos

    ReadOnly Property TaskID As String
        Get
            Return "23FF3F9F-5537-403A-8866-95D6D39F7D6D"
        End Get
    End Property

    Public Sub Run()

        Dim uniao As New UniaoDisciplinasNasHabilitacoes

        uniao.Run(220, "Tecnologias da Informação e da Comunicação", 71, "Tecnologias de Informação e Comunicação", TaskID, False, False, True, 2012, 0)

    End Sub
End Class
