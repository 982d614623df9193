' Stand-in for the ibqsImage image component, which can't be had here: the members that the
' MakeImage page calls. Each Set… call draws at once with System.Drawing onto a Width × Height
' canvas, in the order called; SaveGifToPage writes the canvas as a GIF to the current response.
' Colours are RRGGBB; text angles are in degrees, counter-clockwise; Hue is in degrees and
' Saturation, Contrast and Brightness in percent (-100..100), where 0 leaves the picture as it is.
Imports System
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Drawing.Text
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Web

Namespace ibqsImage

Public Class ibqsImageObject
    Private bmp As Bitmap, g As Graphics, border As Integer

    Public Property Width As Integer = 400
    Public Property Height As Integer = 300

    ' The canvas, made at the first drawing call with the size set by then.
    Private Function Canvas() As Graphics
        If g Is Nothing Then
            bmp = New Bitmap(Width, Height)
            g = Graphics.FromImage(bmp)
            g.Clear(Color.White)
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.TextRenderingHint = TextRenderingHint.AntiAlias
        End If
        Return g
    End Function

    Private Shared Function Box(x1 As Integer, y1 As Integer, x2 As Integer, y2 As Integer) As Rectangle
        Return Rectangle.FromLTRB(Math.Min(x1, x2), Math.Min(y1, y2), Math.Max(x1, x2), Math.Max(y1, y2))
    End Function

    ' Background colour with a frame of the given width and colour around the edge.
    Public Sub SetBgStyle(c As String, frame As Integer, frameColor As String)
        Canvas().Clear(Col(c))
        border = frame
        If frame > 0 Then
            Using p As New Pen(Col(frameColor), frame)
                g.DrawRectangle(p, frame / 2.0F, frame / 2.0F, Width - frame, Height - frame)
            End Using
        End If
    End Sub

    ' A picture file drawn over the canvas (mode 1 at its own size, otherwise stretched); a file
    ' that does not exist draws nothing.
    Public Sub SetLoadImage(file As String, mode As Integer)
        file = file.Replace("\"c, Path.DirectorySeparatorChar)
        If Not IO.File.Exists(file) Then Return
        Using img As Image = Image.FromFile(file)
            If mode = 1 Then Canvas().DrawImage(img, 0, 0) Else Canvas().DrawImage(img, 0, 0, Width, Height)
        End Using
    End Sub

    ' A gradient inside the background's frame: mode 1 horizontal, 2 vertical, 3 and 4 diagonal.
    Public Sub SetGradientStyle(mode As Integer, c1 As String, c2 As String)
        Dim r As New Rectangle(border, border, Width - 2 * border, Height - 2 * border)
        Using b As New LinearGradientBrush(r, Col(c1), Col(c2), CType(Math.Max(0, Math.Min(3, mode - 1)), LinearGradientMode))
            Canvas().FillRectangle(b, r)
        End Using
    End Sub

    Public Sub SetDrawRectangle(x1 As Integer, y1 As Integer, x2 As Integer, y2 As Integer, fill As String, w As Integer, c As String)
        Dim r As Rectangle = Box(x1, y1, x2, y2)
        Using b As New SolidBrush(Col(fill)), p As New Pen(Col(c), w)
            Canvas().FillRectangle(b, r)
            g.DrawRectangle(p, r)
        End Using
    End Sub

    Public Sub SetDrawEllipse(x1 As Integer, y1 As Integer, x2 As Integer, y2 As Integer, fill As String, w As Integer, c As String)
        Dim r As Rectangle = Box(x1, y1, x2, y2)
        Using b As New SolidBrush(Col(fill)), p As New Pen(Col(c), w)
            Canvas().FillEllipse(b, r)
            g.DrawEllipse(p, r)
        End Using
    End Sub

    Public Sub SetDrawLine(x1 As Integer, y1 As Integer, x2 As Integer, y2 As Integer, w As Integer, c As String)
        Using p As New Pen(Col(c), w)
            Canvas().DrawLine(p, x1, y1, x2, y2)
        End Using
    End Sub

    ' Text with its top left at (x, y), turned by angle about that point; style 1 bold, 2 italic,
    ' 4 underline; back, when given, is a colour filled behind the text.
    Public Sub SetDrawText(x As Integer, y As Integer, text As String, size As Integer, font As String, style As Integer, c As String, back As String, angle As Integer)
        Dim state As GraphicsState = Canvas().Save()
        g.TranslateTransform(x, y)
        g.RotateTransform(-angle)
        Using f As New Font(Family(font), size, CType(style, FontStyle)), b As New SolidBrush(Col(c))
            If back <> "" Then
                Using bb As New SolidBrush(Col(back))
                    g.FillRectangle(bb, New RectangleF(PointF.Empty, g.MeasureString(text, f)))
                End Using
            End If
            g.DrawString(text, f, b, 0, 0)
        End Using
        g.Restore(state)
    End Sub

    Public Sub SetHue(v As Integer)
        ' Turns the colours about the grey axis (the usual luminance-preserving hue matrix).
        Dim c As Single = CSng(Math.Cos(v * Math.PI / 180)), s As Single = CSng(Math.Sin(v * Math.PI / 180))
        Adjust(v, {New Single() {0.213F + c * 0.787F - s * 0.213F, 0.213F - c * 0.213F + s * 0.143F, 0.213F - c * 0.213F - s * 0.787F},
                   New Single() {0.715F - c * 0.715F - s * 0.715F, 0.715F + c * 0.285F + s * 0.14F, 0.715F - c * 0.715F + s * 0.715F},
                   New Single() {0.072F - c * 0.072F + s * 0.928F, 0.072F - c * 0.072F - s * 0.283F, 0.072F + c * 0.928F + s * 0.072F}, New Single() {0, 0, 0}})
    End Sub

    Public Sub SetSaturation(v As Integer)
        Dim k As Single = 1 + v / 100.0F, r As Single = 0.3086F * (1 - k), gr As Single = 0.6094F * (1 - k), b As Single = 0.082F * (1 - k)
        Adjust(v, {New Single() {r + k, r, r}, New Single() {gr, gr + k, gr}, New Single() {b, b, b + k}, New Single() {0, 0, 0}})
    End Sub

    Public Sub SetContrast(v As Integer)
        Dim k As Single = 1 + v / 100.0F, t As Single = (1 - k) / 2
        Adjust(v, {New Single() {k, 0, 0}, New Single() {0, k, 0}, New Single() {0, 0, k}, New Single() {t, t, t}})
    End Sub

    Public Sub SetBrightness(v As Integer)
        Dim t As Single = v / 100.0F
        Adjust(v, {New Single() {1, 0, 0}, New Single() {0, 1, 0}, New Single() {0, 0, 1}, New Single() {t, t, t}})
    End Sub

    ' Maps every pixel's (R, G, B) to R·m(0) + G·m(1) + B·m(2) + m(3), clamped; an amount of 0 leaves
    ' the picture as drawn.
    Private Sub Adjust(amount As Integer, m As Single()())
        If amount = 0 Then Return
        Canvas().Flush()
        Dim data As BitmapData = bmp.LockBits(New Rectangle(0, 0, bmp.Width, bmp.Height), ImageLockMode.ReadWrite, PixelFormat.Format32bppArgb)
        Dim px(bmp.Width * bmp.Height - 1) As Integer, o(2) As Integer
        Marshal.Copy(data.Scan0, px, 0, px.Length)
        For i As Integer = 0 To px.Length - 1
            Dim c As Color = Color.FromArgb(px(i))
            For j As Integer = 0 To 2
                o(j) = CInt(Math.Max(0, Math.Min(255, c.R * m(0)(j) + c.G * m(1)(j) + c.B * m(2)(j) + 255 * m(3)(j))))
            Next
            px(i) = Color.FromArgb(c.A, o(0), o(1), o(2)).ToArgb()
        Next
        Marshal.Copy(px, 0, data.Scan0, px.Length)
        bmp.UnlockBits(data)
    End Sub

    Public Sub SaveGifToPage()
        Dim response As HttpResponse = HttpContext.Current.Response
        Using ms As New MemoryStream()
            Canvas()
            bmp.Save(ms, ImageFormat.Gif)
            response.ContentType = "image/gif"
            response.BinaryWrite(ms.ToArray())
        End Using
    End Sub

    Public Sub Close()
        If g IsNot Nothing Then g.Dispose() : bmp.Dispose()
        g = Nothing : bmp = Nothing
    End Sub
End Class

End Namespace
