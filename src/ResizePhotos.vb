Imports GalmelioMais.Core
Imports GalmelioMais.Core.Extensions.Data

''' <summary>
''' Scales down, in proportion, the images of one column of a table in the Imagens database whose
''' longer side exceeds MAX_SIZE pixels, and saves them back in their own format. Smaller images
''' are left as they are.
''' </summary>
Public Class ResizePhotos

    ''' <summary>
    ''' Longest side, in pixels, an image keeps after the run.
    ''' </summary>
    Public Const MAX_SIZE As Integer = 400

    ''' <summary>
    ''' Runs once per taskId, recorded in D_Log; force runs it again whatever the log holds.
    ''' </summary>
    Public Sub Resize(taskId As String, pkColumn As String, imageColumn As String, table As String, force As Boolean)
        Dim log As New GalmelioServices.EnsinoBasico.LogService(taskId, "")
        If Not force AndAlso Not log.CanRunTask(taskId) Then Exit Sub

        Using dt As DataTable = SQL.Q([Shared].BdItem.Imagens, "select " & pkColumn & ", " & imageColumn & " from " & table, SQL.EmptyParam)
            For Each dr As DataRow In dt.Rows
                Dim img As Byte() = dr.Try(imageColumn, CType(Nothing, Byte()))
                If img Is Nothing Then Continue For

                Try
                    Using entrada As New IO.MemoryStream(img), original = Drawing.Image.FromStream(entrada)
                        Dim maior = Math.Max(original.Width, original.Height)
                        If maior <= MAX_SIZE Then Continue For

                        Using novo As New Drawing.Bitmap(original, original.Width * MAX_SIZE \ maior, original.Height * MAX_SIZE \ maior), saida As New IO.MemoryStream()
                            novo.Save(saida, original.RawFormat)
                            SQL.X([Shared].BdItem.Imagens, "update " & table & " set " & imageColumn & " = @imagem where " & pkColumn & " = @pk",
                                  SQL.Parameter("@imagem", saida.ToArray()), SQL.Parameter("@pk", dr(pkColumn)))
                        End Using
                    End Using
                Catch ex As ArgumentException
                    ' Bytes that are no image stay as they are; NotificarFotosAlunosDanificadas lists them.
                End Try
            Next
        End Using

        log.SetLog(taskId)
    End Sub

    ''' <summary>
    ''' The students' photos: column Imagem of table Imagem.
    ''' </summary>
    Public Sub ResizePhotosAlunos(force As Boolean)
        Resize("746D1DA2-996D-4671-BA09-804C751DDBC3", "PK_Imagem", "Imagem", "Imagem", force)
    End Sub

End Class
