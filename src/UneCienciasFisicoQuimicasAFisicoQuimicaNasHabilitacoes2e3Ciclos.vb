''' <summary>
''' Run delegates to UniaoDisciplinasNasHabilitacoes.Run, passing 421 "Ciências Físico-Químicas", 32
''' "Físico-Química", this class's TaskID, three flags, 2012 and 0.
''' </summary>
Public Class UneCienciasFisicoQuimicasAFisicoQuimicaNasHabilitacoes2e3Ciclos

    ReadOnly Property TaskID As String
        Get
            Return "43F79DE7-6C1B-4B43-BAE5-B27A0F27AC2B"
        End Get
    End Property

    Public Sub Run()

        Dim uniao As New UniaoDisciplinasNasHabilitacoes

        uniao.Run(421, "Ciências Físico-Químicas", 32, "Físico-Química", TaskID, False, False, True, 2012, 0)

    End Sub
End Class
