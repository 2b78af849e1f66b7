' Loads an image file and scales it down so its longer side fits a given size while keeping its
' aspect ratio. It returns the result encoded in the source's own format and also writes it to a
' file when a path is given. The public method only opens the file, while the private overload
' does the sizing, drawing and saving and disposes the source image when done. A fixWidth of zero,
' the default, keeps the original size.
Imports System
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO
Imports System.IO.File

Public Interface iShrinkIMG
    Function ShrinkImage(ByVal srcImgFile As String, _
                         Optional ByVal newImgFile As String = Nothing, _
                         Optional ByVal fixWidth As Integer = Nothing) As Byte()
End Interface

Public Class NetShrinkIMG
    Implements iShrinkIMG

    ''' <summary>
    ''' Returns returnValueWhenError whenever CInt throws, for example when a huge Double overflows
    ''' Integer.
    ''' </summary>
    Private Function ToInteger(ByVal obj As Object, _
                               Optional ByVal returnValueWhenError As Integer = 0) As Integer
        Dim result As Integer = 0
        Try
            result = CInt(obj)
        Catch ex As Exception
            result = returnValueWhenError
        End Try
        Return result
    End Function

    Private Function ShrinkImage(ByVal srcImage As Image, _
                                 ByVal newImgFile As String, _
                                 Optional ByVal fixWidth As Integer = Nothing) As Byte()
        ' 初始化返回值
        Dim imgBytes As Byte() = Nothing
        ' Keeping RawFormat makes the output use the source's encoding, such as JPEG or PNG.
        Dim imgFormat As ImageFormat = srcImage.RawFormat
        Dim imgWidth As Integer = 0
        Dim imgHeight As Integer = 0

        ' 原來比例的寬高
        If (srcImage.Width > fixWidth OrElse _
            srcImage.Height > fixWidth) AndAlso fixWidth > 0 Then
            ' 指定寬高
            If srcImage.Width >= srcImage.Height Then
                ' fixWidth caps the longer side, and a square image takes this branch because of
                ' >=. For example, a 1200x900 image with fixWidth 800 becomes 800x600, while
                ' images already within the limit keep their size.
                imgWidth = fixWidth
                ' "/" divides in floating point, and CInt then rounds to the nearest integer. For
                ' example, 800 / 1066 * 800 = 600.375 gives 600; a side is at least 1 pixel.
                imgHeight = Math.Max(1, ToInteger((imgWidth / srcImage.Width) * srcImage.Height))
            Else
                ' In the portrait case, 600x1200 with fixWidth 400 gives height 400 and width 400
                ' / 1200 * 600 = 200.
                imgHeight = fixWidth
                imgWidth = Math.Max(1, ToInteger((imgHeight / srcImage.Height) * srcImage.Width))
            End If
        Else
            imgWidth = srcImage.Width
            imgHeight = srcImage.Height
        End If

        ' 產生縮圖
        Dim newImage As New Bitmap(imgWidth, imgHeight)
        Dim newGraphics As Graphics = Graphics.FromImage(newImage)

        Try
            ' 設定插補模式，提高品質
            newGraphics.InterpolationMode = InterpolationMode.HighQualityBicubic
            newGraphics.CompositingQuality = CompositingQuality.HighQuality
            newGraphics.SmoothingMode = SmoothingMode.HighQuality

            ' 用清除透明底色
            newGraphics.Clear(Color.Transparent)
            ' Passing both rectangles stretches the whole source onto the new size in one pass.
            newGraphics.DrawImage(srcImage, _
                                  New Rectangle(0, 0, imgWidth, imgHeight), _
                                  New Rectangle(0, 0, srcImage.Width, srcImage.Height), _
                                  GraphicsUnit.Pixel)

            ' 保存 MemoryStream
            Dim imgMemoryStream As New MemoryStream
            newImage.Save(imgMemoryStream, imgFormat)

            imgBytes = imgMemoryStream.ToArray

            ' 儲存檔案
            If Not String.IsNullOrEmpty(newImgFile) Then
                ' The file receives exactly the bytes that are returned.
                WriteAllBytes(newImgFile, imgBytes)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            ' Releases the graphics, the new bitmap and the source image whether or not saving
            ' succeeded. Disposing the source also releases the file that Image.FromFile opened.
            newGraphics.Dispose()
            newImage.Dispose()
            srcImage.Dispose()
        End Try
        Return imgBytes
    End Function

    Public Function ShrinkImage(ByVal srcImgFile As String, _
                                Optional ByVal newImgFile As String = Nothing, _
                                Optional ByVal fixWidth As Integer = Nothing) As Byte() _
                            Implements iShrinkIMG.ShrinkImage
        ' fixWidth passes through unchanged, so an omitted value arrives as 0 and no scaling
        ' happens.
        Dim srcImage As Image = Image.FromFile(srcImgFile)
        Return ShrinkImage(srcImage, newImgFile, fixWidth)
    End Function
End Class
