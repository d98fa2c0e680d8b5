''' <summary>
''' Not an ITaskGalmelio; Run only calls the inherited routine.
''' </summary>
Public Class ResizePhotosAlunos
    Inherits ResizePhotos
    Public Sub Run()
        Me.ResizePhotosAlunos(False)
    End Sub
End Class
