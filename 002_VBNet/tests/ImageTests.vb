Imports System.Drawing
Imports System.Drawing.Imaging

''' <summary>The image pages answer a picture of their type and size, drawn by the stand-ins.</summary>
<Collection("VBNet site")>
Public Class ImageTests
    Private ReadOnly site As SiteHost

    Public Sub New(ByVal site As SiteHost)
        Me.site = site
    End Sub

    Private Sub AssertImage(ByVal page As String, ByVal type As String, ByVal format As ImageFormat, ByVal size As Size)
        ' Bitmap.FromStream throws on a body that is not an image, so an error page fails here
        ' rather than at the size check.
        Dim answer = site.Get(page)
        Assert.Equal(type, answer.Type)
        Using image = Bitmap.FromStream(New MemoryStream(answer.Body))
            Assert.Equal(format.Guid, image.RawFormat.Guid)
            Assert.Equal(size, image.Size)
        End Using
    End Sub

    <Fact>
    Public Sub MakeChartAnswersA500By300Jpeg()
        ' XChart defaults to 400 by 300, so this size passes only when the page sets Width to 500.
        AssertImage("/MakeChart.aspx", "image/jpeg", ImageFormat.Jpeg, New Size(500, 300))
    End Sub

    <Fact>
    Public Sub MakeImageAnswersA400By300Gif()
        AssertImage("/MakeImage.aspx", "image/gif", ImageFormat.Gif, New Size(400, 300))
    End Sub
End Class
