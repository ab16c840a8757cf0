''' <summary>
''' How MultiLineText.Compose treats the words of each line.
''' </summary>
Public Enum MultilineTextOptions
  None = 0
  TrimLines = 1
End Enum
