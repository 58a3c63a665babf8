' Renders a given string as a distorted picture with random noise. Each constructor stores the
' text, validates the size and, in the four-argument form, picks a font family, then calls
' GenerateImage once. That method fills a hatched background, shrinks a bold font until the text
' fits, warps the text outline, and scatters small ellipses over it. The finished bitmap and the
' inputs are then exposed only through read-only properties.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Namespace antirobots
    Public Class ImagenAntiBots

        Private m_text As String

        Public ReadOnly Property Text() As String
            Get
                Return m_text
            End Get
        End Property


        Private m_width As Integer

        Public ReadOnly Property Width() As Integer
            Get
                Return m_width
            End Get
        End Property


        Private m_height As Integer

        Public ReadOnly Property Height() As Integer
            Get
                Return m_height
            End Get
        End Property

        Private m_familyName As String

        Private m_image As Bitmap

        Public ReadOnly Property Image() As Bitmap
            Get
                Return m_image
            End Get
        End Property

        ''' <summary>
        ''' One generator per instance supplies both the warp corners and the noise positions, so
        ''' every image comes out different.
        ''' </summary>
        Private m_random As New Random()

        ''' <summary>
        ''' SetDimensions must run before GenerateImage, because drawing reads m_width and m_height;
        ''' a size of zero or less throws before any bitmap is created.
        ''' </summary>
        Public Sub New(ByVal s As String, ByVal width As Integer, ByVal height As Integer)
            Me.m_text = s
            SetDimensions(width, height)
            GenerateImage()
        End Sub

        Public Sub New(ByVal s As String, ByVal width As Integer, ByVal height As Integer, ByVal familyName As String)
            Me.m_text = s
            SetDimensions(width, height)
            SetFamilyName(familyName)
            GenerateImage()
        End Sub

        Private Sub SetDimensions(ByVal width As Integer, ByVal height As Integer)
            If width <= 0 Then
                Throw New ArgumentOutOfRangeException("width", width, "Argument out of range, must be greater than zero.")
            End If
            If height <= 0 Then
                Throw New ArgumentOutOfRangeException("height", height, "Argument out of range, must be greater than zero.")
            End If
            Me.m_width = width
            Me.m_height = height
        End Sub

        ''' <summary>
        ''' Building a throwaway 12-point font tests whether the family can be used; any exception
        ''' falls back to the generic serif family name.
        ''' </summary>
        Private Sub SetFamilyName(ByVal familyName As String)
            Try
                Dim font As New Font(familyName, 12)
                Me.m_familyName = familyName
                font.Dispose()
            Catch ex As Exception
                Me.m_familyName = FontFamily.GenericSerif.Name
            End Try
        End Sub

        Private Sub GenerateImage()

            Dim bitmap As New Bitmap(Me.m_width, Me.m_height, PixelFormat.Format32bppArgb)

            Dim graphics As Graphics = Graphics.FromImage(bitmap)

            graphics.SmoothingMode = SmoothingMode.AntiAlias

            Dim rect As New RectangleF(0, 0, Me.m_width, Me.m_height)

            Dim hatchBrush As New HatchBrush(HatchStyle.SmallConfetti, Color.LightGray, Color.White)
            graphics.FillRectangle(hatchBrush, rect)

            ' Adjust font size until text can be fitted within text
            ' bounds
            Dim fontSize As Single = rect.Height + 1
            Dim textSize As SizeF

            Dim font As Font = Nothing

            ' The first try is the rectangle height in points, e.g. 50 for a 50-pixel-high
            ' picture. The size then drops by one until the text fits the width or reaches 1.
            Do
                fontSize = fontSize - 1
                ' Disposes the previous attempt's font so that only the final size stays alive
                ' after the loop.
                If font IsNot Nothing Then font.Dispose()
                font = New Font(Me.m_familyName, fontSize, FontStyle.Bold)
                textSize = graphics.MeasureString(Me.m_text, font)

            Loop While textSize.Width > rect.Width AndAlso fontSize > 1

            ' Centering both ways places the string path in the middle of the full rectangle
            ' before it is warped.
            Dim format As New StringFormat()

            format.Alignment = StringAlignment.Center
            format.LineAlignment = StringAlignment.Center

            Dim graphicsPath As New GraphicsPath()

            graphicsPath.AddString(Me.m_text, font.FontFamily, font.Style, font.Size, rect, _
                format)

            ' Specify distortion factor
            Dim distortion As Single = 4.0F

            ' Each corner moves inward by up to a quarter of the size; for a width of 200,
            ' Next(200) yields 0 to 199, so the top-left x lands between 0 and 49.75 and the
            ' top-right x between 150.25 and 200.
            Dim points() As PointF = { _
                New PointF(m_random.Next(CInt(rect.Width)) / distortion, _
                    m_random.Next(CInt(rect.Height)) / distortion), _
                New PointF(rect.Width - m_random.Next(CInt(rect.Width)) / distortion, _
                    m_random.Next(CInt(rect.Height)) / distortion), _
                New PointF(m_random.Next(CInt(rect.Width)) / distortion, _
                    rect.Height - m_random.Next(CInt(rect.Height)) / distortion), _
                New PointF(rect.Width - m_random.Next(CInt(rect.Width)) / distortion, _
                    rect.Height - m_random.Next(CInt(rect.Height)) / distortion)}

            Dim matrix As New Matrix()
            ' Shifts the warped path 1 pixel right and 3 pixels down.
            matrix.Translate(1, 3)

            graphicsPath.Warp(points, rect, matrix, WarpMode.Perspective)

            hatchBrush.Dispose()
            ' This brush fills the text and is reused for the noise, so the noise matches the text
            ' pattern.
            hatchBrush = New HatchBrush(HatchStyle.OutlinedDiamond, Color.Orange, Color.BlueViolet)

            graphics.FillPath(hatchBrush, graphicsPath)

            ' Add "noise" to the image to thwart Optical Character Recognition (OCR) software
            Dim max As Integer = Math.Max(CInt(rect.Width), CInt(rect.Height))
            ' The ellipse count scales with area: 200 by 50 gives 10000 / 30, about 333.3, which
            ' CInt makes 333 passes.
            For i As Integer = 0 To CInt(rect.Width * rect.Height / 30.0F) - 1
                Dim x As Integer = m_random.Next(CInt(rect.Width))
                Dim y As Integer = m_random.Next(CInt(rect.Height))
                ' Sizes stay below the longer side divided by 50; for 200 that is Next(4), so 0 to
                ' 3 pixels, and sides under 25 give Next(0), which is zero.
                Dim w As Integer = m_random.Next(CInt(max / 50))
                Dim h As Integer = m_random.Next(CInt(max / 50))

                graphics.FillEllipse(hatchBrush, x, y, w, h)
            Next

            font.Dispose()
            hatchBrush.Dispose()
            graphics.Dispose()
            format.Dispose()
            graphicsPath.Dispose()
            matrix.Dispose()

            ' The bitmap is kept undisposed because it is handed out through the Image property.
            Me.m_image = bitmap

        End Sub
    End Class

End Namespace
