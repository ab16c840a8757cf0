' Finds a path with no existing file by trying the name as given, then name_1, name_2 and so on
' before the extension, until File.Exists reports no file.
Imports System.IO

Public Class FileFuncs

  Public Shared Function ToUniqueFilePath(ByVal path As String) As String
    Dim documentName As String = System.IO.Path.GetFileNameWithoutExtension(path)
    Dim documentExtension As String = System.IO.Path.GetExtension(path)
    Dim basePath As String = path.Substring(0, path.LastIndexOf(System.IO.Path.DirectorySeparatorChar) + 1)

    Dim candidateName = ""
    Dim found = False
    Dim count = 0


    While (Not (found))

      ' Example: for C:\d\a.txt with a.txt and a_1.txt present, the passes try a.txt and a_1.txt,
      ' then return C:\d\a_2.txt.
      candidateName = If(count > 0, String.Format("{0}_{1}", documentName, count), documentName)
      path = String.Format("{0}{1}{2}", basePath, candidateName, documentExtension)
      found = Not File.Exists(path)
      count += 1

    End While

    Return path
  End Function

End Class
