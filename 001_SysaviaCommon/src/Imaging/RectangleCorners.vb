Namespace Imaging

  ''' <summary>
  ''' The corners RoundedRectangle.Create rounds; combine them with Or.
  ''' </summary>
  <Flags>
  Public Enum RectangleCorners
    None = 0
    TopLeft = 1
    TopRight = 2
    BottomLeft = 4
    BottomRight = 8
    All = TopLeft Or TopRight Or BottomLeft Or BottomRight
  End Enum

End Namespace
