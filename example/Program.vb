''' <summary>
''' Usage: text width height output.png [font family]. Writes the picture as PNG.
''' </summary>
Module Program
    Function Main(ByVal args() As String) As Integer
        Dim picture As ImagenAntiBots.antirobots.ImagenAntiBots
        Try
            ' More than four arguments means the fifth names a font family; otherwise the
            ' three-argument constructor is used.
            If args.Length > 4 Then
                picture = New ImagenAntiBots.antirobots.ImagenAntiBots(args(0), CInt(args(1)), CInt(args(2)), args(4))
            Else
                picture = New ImagenAntiBots.antirobots.ImagenAntiBots(args(0), CInt(args(1)), CInt(args(2)))
            End If
        Catch ex As ArgumentOutOfRangeException
            ' Thrown for a zero or negative width or height; reported on standard error with exit
            ' code 1.
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try
        picture.Image.Save(args(3), System.Drawing.Imaging.ImageFormat.Png)
        Console.WriteLine("Text: {0}, Width: {1}, Height: {2}", picture.Text, picture.Width, picture.Height)
        Return 0
    End Function
End Module
