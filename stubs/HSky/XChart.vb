' Stand-in for the HSky XChart chart component, which can't be had here: the members that the
' MakeChart page calls. It draws a plain 2D bar chart with System.Drawing: the background, the title
' and the foot, the axes with a value scale, one bar per AddValue in its colour with its label, and
' the legend with the series' name. The other settings are kept but not drawn. Colours are RRGGBB.
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Drawing.Text
Imports System.IO

Namespace HSky

Public Class XChart
    Private ReadOnly kept As New Dictionary(Of String, Object())
    Private ReadOnly values As New List(Of Tuple(Of Double, String, String))
    Private g As Graphics, seriesName As String = "", seriesColor As String = "000000"

    Public Property Title As String = ""
    Public Property Foot As String = ""
    Public Property TitleAlign As Integer = 2
    Public Property FootAlign As Integer = 2
    Public Property Width As Integer = 400
    Public Property Height As Integer = 300
    Public Property ViewAxis As Boolean = True
    Public Property HText As String = ""
    Public Property VText As String = ""
    Public Property BgColor As String = "FFFFFF"
    Public Property View3D As Boolean
    Public Property Percent3D As Integer
    Public Property ViewLegend As Boolean = True
    Public Property LegendAlign As Integer
    Public Property LegendStyle As Integer
    Public Property ViewMarks As Boolean
    Public Property ViewClipped As Boolean
    Public Property MarksLength As Integer

    Private Sub Keep(key As String, ParamArray v As Object())
        kept(key) = v
    End Sub

    Public Sub SetGradientColor(style As Integer, c1 As String, c2 As String)
        Keep("Gradient", style, c1, c2)
    End Sub
    Public Sub SetHWallColor(c As String)
        Keep("HWall", c)
    End Sub
    Public Sub SetVWallColor(c As String)
        Keep("VWall", c)
    End Sub
    Public Sub SetHAxisStyle(w As Integer, c As String)
        Keep("HAxis", w, c)
    End Sub
    Public Sub SetVAxisStyle(w As Integer, c As String)
        Keep("VAxis", w, c)
    End Sub
    Public Sub SetHGridStyle(w As Integer, c As String)
        Keep("HGrid", w, c)
    End Sub
    Public Sub SetVGridStyle(w As Integer, c As String)
        Keep("VGrid", w, c)
    End Sub
    Public Sub SetHLabelStyle(style As Integer, show As Boolean)
        Keep("HLabelStyle", style, show)
    End Sub
    Public Sub SetVLabelStyle(style As Integer, show As Boolean)
        Keep("VLabelStyle", style, show)
    End Sub
    Public Sub SetTitleFont(size As Integer, name As String, style As Integer, c As String)
        Keep("TitleFont", size, name, style, c)
    End Sub
    Public Sub SetFootFont(size As Integer, name As String, style As Integer, c As String)
        Keep("FootFont", size, name, style, c)
    End Sub
    Public Sub SetHLabelFont(size As Integer, name As String, style As Integer, c As String)
        Keep("HLabelFont", size, name, style, c)
    End Sub
    Public Sub SetVLabelFont(size As Integer, name As String, style As Integer, c As String)
        Keep("VLabelFont", size, name, style, c)
    End Sub
    Public Sub SetHTextFont(size As Integer, name As String, style As Integer, c As String)
        Keep("HTextFont", size, name, style, c)
    End Sub
    Public Sub SetVTextFont(size As Integer, name As String, style As Integer, c As String)
        Keep("VTextFont", size, name, style, c)
    End Sub
    Public Sub SetLegendFont(size As Integer, name As String, style As Integer, c As String)
        Keep("LegendFont", size, name, style, c)
    End Sub
    Public Sub SetLegendColor(c As String)
        Keep("LegendColor", c)
    End Sub
    Public Sub SetLegendShadow(size As Integer, c As String)
        Keep("LegendShadow", size, c)
    End Sub
    Public Sub SetFrameStyle(style As Integer, c As String)
        Keep("Frame", style, c)
    End Sub
    Public Sub SetSeriesColorEach(flag As Boolean)
        Keep("SeriesColorEach", flag)
    End Sub
    Public Sub SetValueColorEach(flag As Boolean)
        Keep("ValueColorEach", flag)
    End Sub
    Public Sub SetBorderStyle(style As Integer, w As Integer, c As String)
        Keep("Border", style, w, c)
    End Sub
    Public Sub SetMarksBorderStyle(style As Integer, c As String)
        Keep("MarksBorder", style, c)
    End Sub
    Public Sub SetBarStyle(style As Integer, w As Integer, c As String)
        Keep("Bar", style, w, c)
    End Sub
    Public Sub SetMarksFont(size As Integer, name As String, style As Integer, c As String, back As String)
        Keep("MarksFont", size, name, style, c, back)
    End Sub
    Public Sub SetMarksStyle(style As Integer, inside As Boolean)
        Keep("MarksStyle", style, inside)
    End Sub

    Public Sub AddSeries(count As Integer, name As String, c As String)
        seriesName = name : seriesColor = c
    End Sub

    Public Sub AddValue(value As Double, label As String, c As String)
        values.Add(Tuple.Create(value, label, c))
    End Sub

    Public Sub Clear()
        values.Clear() : seriesName = "" : seriesColor = "000000"
    End Sub

    Public Sub Close()
        Clear() : kept.Clear()
    End Sub

    ' Argument i of a kept setting, or the default when it was not set.
    Private Function Arg(key As String, i As Integer, dflt As Object) As Object
        Return If(kept.ContainsKey(key), kept(key)(i), dflt)
    End Function

    Private Function FontOf(key As String) As Font
        Return New Font(Family(CStr(Arg(key, 1, "宋体"))), CSng(Arg(key, 0, 9)), CType(Arg(key, 2, 0), FontStyle))
    End Function

    Private Sub Fill(c As Object, r As RectangleF)
        Using b As New SolidBrush(Col(c))
            g.FillRectangle(b, r)
        End Using
    End Sub

    Private Sub Line(key As String, x1 As Single, y1 As Single, x2 As Single, y2 As Single)
        Using p As New Pen(Col(Arg(key, 1, "000000")), CSng(Arg(key, 0, 1)))
            g.DrawLine(p, x1, y1, x2, y2)
        End Using
    End Sub

    ' Text in the font kept under key, at x (align 1), centred (2) or right-aligned (3) in the width w.
    Private Sub Text(s As String, key As String, x As Single, y As Single, Optional align As Integer = 1, Optional w As Single = 0)
        Using f As Font = FontOf(key), b As New SolidBrush(Col(Arg(key, 3, "000000")))
            g.DrawString(s, f, b, x + (w - g.MeasureString(s, f).Width) * (align - 1) / 2, y)
        End Using
    End Sub

    Private Function Measure(s As String, key As String) As SizeF
        Using f As Font = FontOf(key)
            Return g.MeasureString(If(s = "", " ", s), f)
        End Using
    End Function

    Public ReadOnly Property JpgImage(quality As Integer) As Object
        Get
            Using bmp As New Bitmap(Width, Height, PixelFormat.Format24bppRgb), ms As New MemoryStream()
                g = Graphics.FromImage(bmp)
                Draw()
                g.Dispose()
                Dim p As New EncoderParameters(1)
                p.Param(0) = New EncoderParameter(Encoder.Quality, CLng(quality))
                bmp.Save(ms, Array.Find(ImageCodecInfo.GetImageEncoders(), Function(c) c.FormatID = ImageFormat.Jpeg.Guid), p)
                Return ms.ToArray()
            End Using
        End Get
    End Property

    Private Sub Draw()
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.TextRenderingHint = TextRenderingHint.AntiAlias
        g.Clear(Col(BgColor))
        ' Title at the top, foot at the bottom, legend at the right; the plot takes the rest.
        Dim titleH As Single = Measure(Title, "TitleFont").Height, footH As Single = Measure(Foot, "FootFont").Height
        Text(Title, "TitleFont", 8, 6, TitleAlign, Width - 16)
        Text(Foot, "FootFont", 8, Height - footH - 6, FootAlign, Width - 16)
        Dim right As Single = Width - 12
        If ViewLegend Then
            Dim ls As SizeF = Measure(seriesName, "LegendFont"), sh As Single = CSng(Arg("LegendShadow", 0, 0))
            Dim box As New RectangleF(Width - ls.Width - 38, (Height - ls.Height) / 2 - 4, ls.Width + 26, ls.Height + 8)
            Fill(Arg("LegendShadow", 1, "808080"), New RectangleF(box.X + sh, box.Y + sh, box.Width, box.Height))
            Fill(Arg("LegendColor", 0, "FFFFFF"), box)
            g.DrawRectangle(Pens.Black, box.X, box.Y, box.Width, box.Height)
            Fill(seriesColor, New RectangleF(box.X + 6, box.Y + box.Height / 2 - 5, 10, 10))
            Text(seriesName, "LegendFont", box.X + 20, box.Y + 4)
            right = box.X - 12
        End If
        ' A scale of round steps, about five, up to the largest value.
        Dim top As Double = 1
        For Each v In values
            top = Math.Max(top, v.Item1)
        Next
        Dim stp As Double = Math.Pow(10, Math.Floor(Math.Log10(top / 5)))
        stp *= If(top / 5 <= stp, 1, If(top / 5 <= 2 * stp, 2, If(top / 5 <= 5 * stp, 5, 10)))
        top = Math.Ceiling(top / stp) * stp
        Dim labelW As Single = Measure(top.ToString(), "VLabelFont").Width, hTextH As Single = Measure(HText, "HTextFont").Height
        Dim plot As New RectangleF(12 + Measure(VText, "VTextFont").Height + labelW, 14 + titleH, 0, 0)
        plot.Width = right - plot.X
        plot.Height = Height - footH - 16 - Measure("M", "HLabelFont").Height - hTextH - plot.Y
        Using b As New LinearGradientBrush(plot, Col(Arg("Gradient", 1, BgColor)), Col(Arg("Gradient", 2, BgColor)), LinearGradientMode.Vertical)
            g.FillRectangle(b, plot)
        End Using
        For v As Double = 0 To top + stp / 2 Step stp
            Dim y As Single = CSng(plot.Bottom - v / top * plot.Height)
            If v > 0 Then Line("HGrid", plot.Left, y, plot.Right, y)
            Text(v.ToString(), "VLabelFont", plot.Left - labelW - 4, y - Measure("0", "VLabelFont").Height / 2, 3, labelW)
        Next
        Dim state As GraphicsState = g.Save()
        g.TranslateTransform(6, plot.Top + plot.Height / 2)
        g.RotateTransform(-90)
        Text(VText, "VTextFont", -plot.Height / 2, 0, 2, plot.Height)
        g.Restore(state)
        Text(HText, "HTextFont", plot.Left, Height - footH - 10 - hTextH, 2, plot.Width)
        ' One bar per value, its label under it.
        Dim slot As Single = plot.Width / Math.Max(1, values.Count)
        For i As Integer = 0 To values.Count - 1
            Dim h As Single = CSng(values(i).Item1 / top * plot.Height)
            Dim bar As New RectangleF(plot.Left + slot * i + slot / 5, plot.Bottom - h, slot * 3 / 5, h)
            Fill(values(i).Item3, bar)
            Using p As New Pen(Col(Arg("Border", 2, "000000")))
                g.DrawRectangle(p, bar.X, bar.Y, bar.Width, bar.Height)
            End Using
            Text(values(i).Item2, "HLabelFont", plot.Left + slot * i, plot.Bottom + 3, 2, slot)
        Next
        If ViewAxis Then
            Line("VAxis", plot.Left, plot.Top, plot.Left, plot.Bottom)
            Line("HAxis", plot.Left, plot.Bottom, plot.Right, plot.Bottom)
        End If
    End Sub
End Class

End Namespace
