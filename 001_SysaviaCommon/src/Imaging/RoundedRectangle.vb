' Builds closed GraphicsPath outlines of rectangles with rounded corners. The Rectangle overloads
' do the work, and the x, y, width, height overloads only wrap their numbers in a Rectangle and
' forward. The overload without a radius uses half the height, which fully rounds the short ends
' of a wide rectangle.
Imports System.Drawing
Imports System.Drawing.Drawing2D

Namespace Imaging

  Public Class RoundedRectangle
#Region "Create Method Overload"
    Public Shared Function Create(ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer,
                                               ByVal radius As Integer, ByVal corners As RectangleCorners) As GraphicsPath
      Return RoundedRectangle.Create(New Rectangle(x, y, width, height), radius, corners)
    End Function

    ''' <summary>
    ''' Walks clockwise from the top-left corner, moving one diameter-sized square to each corner in
    ''' turn. A selected corner adds a quarter arc and an unselected one adds a radius-long straight
    ''' piece at the corner, and the path joins consecutive pieces with straight edges.
    ''' </summary>
    Public Shared Function Create(ByVal rect As Rectangle, ByVal radius As Integer, ByVal c As RectangleCorners) _
      As GraphicsPath
      Dim roundedRect As GraphicsPath = New GraphicsPath()
      Dim diameter As Integer = radius * 2
      Dim arcRectangleWidthHeight As Size = New Size(diameter, diameter)
      Dim arcRectangle As Rectangle = New Rectangle(rect.Location, arcRectangleWidthHeight)

      ' top left arc
      If ((c And RectangleCorners.TopLeft) = RectangleCorners.TopLeft) Then
        ' Angles are in degrees clockwise from the positive x axis, so starting at 180 and
        ' sweeping 90 traces the corner from the left edge up to the top edge.
        roundedRect.AddArc(arcRectangle, 180, 90)
      Else
        ' Example: rect (0, 0, 100, 40) with radius 10 draws (0, 0) to (10, 0), which keeps the
        ' square corner point on the path.
        roundedRect.AddLine(rect.X, rect.Y, rect.X + radius, rect.Y)
      End If

      ' top right arc
      arcRectangle.X = rect.Right - diameter
      ' X is moved before this test because the bottom-right step reuses it and changes only Y;
      ' the bottom-left step then resets X and keeps that Y.
      If ((c And RectangleCorners.TopRight) = RectangleCorners.TopRight) Then
        roundedRect.AddArc(arcRectangle, 270, 90)
      Else
        roundedRect.AddLine(rect.Right - radius, rect.Y, rect.Right, rect.Y)
      End If

      ' bottom right arc
      arcRectangle.Y = rect.Bottom - diameter
      If ((c And RectangleCorners.BottomRight) = RectangleCorners.BottomRight) Then
        roundedRect.AddArc(arcRectangle, 0, 90)
      Else
        roundedRect.AddLine(rect.Right, rect.Bottom - radius, rect.Right, rect.Bottom)
      End If

      ' bottom left arc
      arcRectangle.X = rect.Left
      If ((c And RectangleCorners.BottomLeft) = RectangleCorners.BottomLeft) Then
        roundedRect.AddArc(arcRectangle, 90, 90)
      Else
        roundedRect.AddLine(rect.X + radius, rect.Bottom, rect.X, rect.Bottom)
      End If

      ' CloseFigure adds the final left edge back to the start point.
      roundedRect.CloseFigure()
      Return roundedRect
    End Function


    Public Shared Function Create(ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer,
                                               ByVal radius As Integer) As GraphicsPath
      Return RoundedRectangle.Create(New Rectangle(x, y, width, height), radius)
    End Function

    Public Shared Function Create(ByVal rect As Rectangle, ByVal radius As Integer) As GraphicsPath
      Dim roundedRect As GraphicsPath = New GraphicsPath()
      Dim diameter As Integer = radius * 2
      Dim arcRectangleWidthHeight As Size = New Size(diameter, diameter)
      Dim arcRectangle As Rectangle = New Rectangle(rect.Location, arcRectangleWidthHeight)

      ' top left arc
      roundedRect.AddArc(arcRectangle, 180, 90)

      ' top right arc
      arcRectangle.X = rect.Right - diameter
      roundedRect.AddArc(arcRectangle, 270, 90)

      ' bottom right arc
      arcRectangle.Y = rect.Bottom - diameter
      roundedRect.AddArc(arcRectangle, 0, 90)

      ' bottom left arc
      arcRectangle.X = rect.Left
      roundedRect.AddArc(arcRectangle, 90, 90)

      roundedRect.CloseFigure()
      Return roundedRect
    End Function


    Public Shared Function Create(ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer) As GraphicsPath
      Return RoundedRectangle.Create(New Rectangle(x, y, width, height))
    End Function

    Public Shared Function Create(ByVal rect As Rectangle) As GraphicsPath
      ' Integer division: height 25 gives radius 12 and arc squares 24 pixels across.
      Dim radius As Integer = rect.Height \ 2
      Return RoundedRectangle.Create(rect, radius)
    End Function
#End Region

  End Class

End Namespace
