' Rebuilds an XML element's text line by line. Blank lines are dropped and lines wrapped in "["
' and "]" are kept trimmed. The rest are split on spaces, optionally trimmed piece by piece, and
' rejoined with single spaces.
Imports System.Text
Imports System.Xml.Linq

Public Class MultiLineText

#Region "Overload Methods"
  Public Shared Function Compose(ByVal xml As XElement,
                                 Optional options As MultilineTextOptions = MultilineTextOptions.None) As String

    Const ALIAS_PREFIX As String = "["
    Const ALIAS_SUFFIX As String = "]"
    Const CHAR_NEW_LINE As Char = ChrW(10)


    Dim queryMultiLine = New StringBuilder()
    Dim lines = xml.Value.Replace(vbCrLf, vbLf).Split(CHAR_NEW_LINE)
    Dim formatQuery = Function(sql As IEnumerable(Of String))
                        Return If(options = MultilineTextOptions.TrimLines, sql.Select(Function(q) q.Trim()), sql)
                      End Function


    ' The bracket test sees the untrimmed line, so an indented [x] is handled as an ordinary line;
    ' returning Object lets both kinds share one sequence.
    For Each sql In lines.Where(Function(q) (String.IsNullOrWhiteSpace(q) = False)) _
          .Select(Function(v) If(v.StartsWith(ALIAS_PREFIX) AndAlso v.EndsWith(ALIAS_SUFFIX), CObj(v.Trim),
                                 New List(Of String)(formatQuery(v.Split(" "c)))))

      If TypeOf sql Is String Then

        queryMultiLine.AppendFormat("{0}{1}", CType(sql, String), CHAR_NEW_LINE)
        Continue For
      End If

      ' AppendLine puts Environment.NewLine before each ordinary line on top of its trailing line
      ' feed, so consecutive ordinary lines end up with an empty line between them.
      queryMultiLine.AppendLine()
      queryMultiLine.Append(String.Join(" ", CType(sql, IEnumerable(Of String))) + CHAR_NEW_LINE)

    Next

    Return queryMultiLine.ToString()
  End Function

  Public Sub New()

  End Sub

#End Region

End Class
