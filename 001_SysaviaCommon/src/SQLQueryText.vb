''' <summary>
''' Adds no members of its own; it exposes MultiLineText's shared Compose under another class name.
''' </summary>
Public Class SQLQueryText
  Inherits MultiLineText

  Public Sub New()

  End Sub

End Class
