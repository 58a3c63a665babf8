Public Class ImagenAntiBotsTests

    ' Pixels of the letters' brush (Orange or BlueViolet) in rows fromY to toY.
    Private Shared Function BrushPixels(ByVal image As Bitmap, ByVal fromY As Integer, ByVal toY As Integer) As Integer
        Dim count As Integer = 0
        For x As Integer = 0 To image.Width - 1
            For y As Integer = fromY To toY
                Dim c As Integer = image.GetPixel(x, y).ToArgb()
                If c = Color.Orange.ToArgb() OrElse c = Color.BlueViolet.ToArgb() Then count += 1
            Next
        Next
        Return count
    End Function

    <Fact>
    Public Sub DrawsTextAtTheAskedSize()
        Dim picture As New ImagenAntiBots.antirobots.ImagenAntiBots("Hola123", 200, 50)
        Assert.Equal(New Size(200, 50), picture.Image.Size)
        Assert.True(BrushPixels(picture.Image, 0, 49) > 500)
    End Sub

    <Fact>
    Public Sub DrawsTextInANamedFont()
        ' At this size there is no noise (see below), so only the font's letters carry the brush.
        Dim serif As New ImagenAntiBots.antirobots.ImagenAntiBots("Hola123", 70, 20, "DejaVu Serif")
        Dim plain As New ImagenAntiBots.antirobots.ImagenAntiBots("Hola123", 70, 20)
        Assert.True(BrushPixels(serif.Image, 0, 19) > 0)
        Assert.NotEqual(BrushPixels(plain.Image, 0, 19), BrushPixels(serif.Image, 0, 19))
    End Sub

    <Fact>
    Public Sub RefusesZeroOrNegativeSize()
        Assert.Equal("width", Assert.Throws(Of ArgumentOutOfRangeException)(
            Function() New ImagenAntiBots.antirobots.ImagenAntiBots("a", 0, 50)).ParamName)
        Assert.Equal("height", Assert.Throws(Of ArgumentOutOfRangeException)(
            Function() New ImagenAntiBots.antirobots.ImagenAntiBots("a", 50, 0, "DejaVu Serif")).ParamName)
    End Sub

    <Fact>
    Public Sub ShrinksTheFontUntilTheTextFitsTheWidth()
        ' Below 75 pixels on each side the noise dots have zero size, so only letters carry the
        ' brush. At the first try's 20 points this text wraps onto lines that reach the bottom
        ' row; shrunk, it stands on one line in the middle.
        Dim picture As New ImagenAntiBots.antirobots.ImagenAntiBots("Hola123Hola123", 70, 20)
        Assert.True(BrushPixels(picture.Image, 1, 18) > 0)
        Assert.Equal(0, BrushPixels(picture.Image, 0, 0) + BrushPixels(picture.Image, 19, 19))
    End Sub
End Class
