Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports SyveDor
Imports Xunit

Public Class NetShrinkIMGTests
    ''' <summary>
    ''' Saves a blank bitmap of the given size and format to a new temp file and returns that path.
    ''' </summary>
    Private Shared Function MakeImage(width As Integer, height As Integer, format As ImageFormat) As String
        Dim file = Path.GetTempFileName()
        Using bmp As New Bitmap(width, height)
            bmp.Save(file, format)
        End Using
        Return file
    End Function

    <Fact>
    Public Sub ShrinksToTheWidthAndWritesTheFile()
        Dim newFile = Path.GetTempFileName()
        ' The returned bytes are also the file written to the new path: 200×100 shrunk to width 50
        ' keeps the 2:1 ratio as 50×25, in the source's PNG format.
        Dim bytes = New NetShrinkIMG().ShrinkImage(MakeImage(200, 100, ImageFormat.Png), newFile, 50)
        Assert.Equal(bytes, File.ReadAllBytes(newFile))
        Using img = Image.FromStream(New MemoryStream(bytes))
            Assert.Equal(New Size(50, 25), img.Size)
            Assert.Equal(ImageFormat.Png, img.RawFormat)
        End Using
    End Sub

    <Fact>
    Public Sub TallImagesAndNoWidthKeepTheRatio()
        Dim shrink As New NetShrinkIMG()
        ' With no output file, a tall 90×120 image has the limit applied to its height: 60/120
        ' halves both sides to 45×60, still JPEG.
        Using img = Image.FromStream(New MemoryStream(shrink.ShrinkImage(MakeImage(90, 120, ImageFormat.Jpeg), Nothing, 60)))
            Assert.Equal(New Size(45, 60), img.Size)
            Assert.Equal(ImageFormat.Jpeg, img.RawFormat)
        End Using
        ' Without a size the image keeps its 90×120 size.
        Using img = Image.FromStream(New MemoryStream(shrink.ShrinkImage(MakeImage(90, 120, ImageFormat.Png))))
            Assert.Equal(New Size(90, 120), img.Size)
        End Using
    End Sub
End Class
