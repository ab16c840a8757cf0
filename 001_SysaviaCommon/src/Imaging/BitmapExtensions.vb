' Saves bitmaps as JPEG at quality 100, either straight to a stream or to a new file that is
' encoded into memory first and then copied out.
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.CompilerServices

Namespace Imaging

  Public Module BitmapExtensions


    <Extension>
    Public Sub SaveJPG100(ByVal bmp As Bitmap, ByVal filename As String)
      Using ms As New MemoryStream()
        bmp.SaveJPG100(ms)
        ' FileMode.CreateNew throws IOException when the file exists, so nothing is overwritten,
        ' and the file is created only after encoding has succeeded.
        Using fs = System.IO.File.Open(filename, FileMode.CreateNew, FileAccess.Write)
          ms.WriteTo(fs)
        End Using
      End Using

      Return
    End Sub

    <Extension>
    Public Sub SaveJPG100(ByVal bmp As Bitmap, ByVal stream As Stream)

      Dim myEncoderParameters As New EncoderParameters(1)
      myEncoderParameters.Param(0) = New EncoderParameter(System.Drawing.Imaging.Encoder.Quality, 100L)

      bmp.Save(stream, GetEncoder(ImageFormat.Jpeg), myEncoderParameters)
    End Sub

    <Extension>
    Public Function GetEncoder(ByVal format As ImageFormat) As ImageCodecInfo
      For Each codec As ImageCodecInfo In ImageCodecInfo.GetImageDecoders()
        If codec.FormatID = format.Guid Then
          Return codec
        End If
      Next
      Return Nothing
    End Function

  End Module

End Namespace
