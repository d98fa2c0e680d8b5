''' <summary>
''' Run delegates to UniaoDisciplinasNasHabilitacoes.Run, passing 4 "Língua Portuguesa", 168
''' "Português", this TaskID, three flags, 2012 and 0.
''' </summary>
Public Class UneLinguaPortuguesaAPortuguesNasHabilitacoes2e3Ciclos

    ReadOnly Property TaskID As String
        Get
            Return "3CA3A39B-6A94-48F2-9715-CFE3C6D432F4"
        End Get
    End Property

    Public Sub Run()

        Dim uniao As New UniaoDisciplinasNasHabilitacoes

        uniao.Run(4, "Língua Portuguesa", 168, "Português", TaskID, True, True, True, 2012, 0)

    End Sub
End Class
