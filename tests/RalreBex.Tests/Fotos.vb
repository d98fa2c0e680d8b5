' Test helper: images made in code, as SQLite blob literals, and the size of stored ones.
Public Module Fotos

    ''' <summary>
    ''' Paints a whole bitmap of the given size, saves it in the given format and returns its bytes
    ''' as an X'…' hex literal for an SQL insert.
    ''' </summary>
    Public Function Foto(largura As Integer, altura As Integer, formato As Drawing.Imaging.ImageFormat) As String
        Using img As New Drawing.Bitmap(largura, altura), ms As New IO.MemoryStream()
            Using g = Drawing.Graphics.FromImage(img)
                g.Clear(Drawing.Color.SteelBlue)
            End Using
            img.Save(ms, formato)
            ' BitConverter gives byte pairs joined by dashes, and dropping the dashes leaves plain
            ' hex.
            Return "X'" & BitConverter.ToString(ms.ToArray()).Replace("-", "") & "'"
        End Using
    End Function

    Public Function Tamanho(imagem As Object) As String
        ' Throws InvalidCastException unless given a Byte(), and returns the width x height
        ' followed by the format name.
        Using ms As New IO.MemoryStream(DirectCast(imagem, Byte())), img = Drawing.Image.FromStream(ms)
            Return img.Width & "x" & img.Height & " " & New Drawing.ImageFormatConverter().ConvertToString(img.RawFormat)
        End Using
    End Function

End Module
