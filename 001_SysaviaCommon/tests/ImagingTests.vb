''' <summary>
''' Checks the image helpers. SaveJPG100 must write JPEG data to a stream and to a new file of the
''' same length, and must refuse to overwrite an existing file. RoundedRectangle.Create must round
''' only the corners given in its flags, with a radius that defaults to half the height.
''' </summary>
Public Class ImagingTests

  <Fact>
  Public Sub SaveJPG100_WritesAJpegToAStreamAndNeverOverwritesAFile()
    Dim file = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() + ".jpg")

    Assert.Equal(ImageFormat.Jpeg.Guid, ImageFormat.Jpeg.GetEncoder().FormatID)
    Using bmp As New Bitmap(8, 8), ms As New MemoryStream()
      bmp.SaveJPG100(ms)
      ' &HFF &HD8 is the JPEG start-of-image marker.
      Assert.Equal({&HFF, &HD8}, ms.ToArray().Take(2).Select(Function(b) CInt(b)).ToArray())

      bmp.SaveJPG100(file)
      Assert.Equal(ms.Length, New FileInfo(file).Length)
      Assert.Throws(Of IOException)(Sub() bmp.SaveJPG100(file))
    End Using
    IO.File.Delete(file)
  End Sub

  <Fact>
  Public Sub RoundedRectangle_RoundsTheChosenCorners()
    Using all = RoundedRectangle.Create(0, 0, 100, 30, 10), someCorners = RoundedRectangle.Create(0, 0, 100, 30, 10, RectangleCorners.TopLeft Or RectangleCorners.BottomRight),
          none = RoundedRectangle.Create(0, 0, 100, 30, 10, RectangleCorners.None), halfHeight = RoundedRectangle.Create(0, 0, 100, 30)
      ' Point (1,1) falls inside the 10-unit rounding of the top-left corner, so it is outside a
      ' path rounded there and inside a square one; (98,1), (98,28) and (1,28) probe the other
      ' three corners.
      Assert.False(all.IsVisible(1, 1))
      Assert.True(none.IsVisible(1, 1))
      Assert.False(someCorners.IsVisible(1, 1))
      Assert.True(someCorners.IsVisible(98, 1))
      Assert.False(someCorners.IsVisible(98, 28))
      Assert.True(someCorners.IsVisible(1, 28))
      ' The default radius is half the height.
      Assert.Equal(RoundedRectangle.Create(0, 0, 100, 30, 15).PathPoints, halfHeight.PathPoints)
    End Using
  End Sub

End Class
