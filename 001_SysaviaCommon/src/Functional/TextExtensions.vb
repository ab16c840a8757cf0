' Adds string extension methods that collapse whitespace and substitute a default for blank text.
' Others test text against several prefixes, suffixes or substrings, or against one keyword while
' ignoring case. Each ParamArray overload casts its array to IEnumerable(Of String) and forwards
' to the sequence overload, so every multi-candidate test is written once.
Imports System.Runtime.CompilerServices

Namespace Functional

  Public Module TextExtensions

    <Extension>
    Public Function ShrinkWhiteSpaces(ByVal text As String) As String
           ' Only runs of two or more whitespace characters, tabs and line breaks included, become
           ' one space; a lone tab or newline is left as it is.
           Return _
            System.Text.RegularExpressions.Regex.Replace(text, "\s{2,}", " ")

    End Function

    <Extension>
    Public Function IfIsNullOrWhiteSpace(ByVal text As String, Optional defaultText As String = "") As String

   Return _
      If(String.IsNullOrWhiteSpace(text), defaultText, text)

    End Function

    <Extension>
    Public Function IfNotWhiteSpace(Of TResult)(ByVal text As String,
                                                ByVal textTransformer As Func(Of String, TResult),
                                                Optional defaultValue As TResult = Nothing) As TResult

   ' Null, empty or whitespace-only text returns defaultValue without calling the transformer.
   Return _
      If(String.IsNullOrWhiteSpace(text), defaultValue, textTransformer(text))

    End Function

    <Extension>
    Public Function IfNotWhiteSpace(ByVal text As String, ByVal textTransformer As Func(Of String, String)) As String

   Return _
          text.IfNotWhiteSpace(Of String)(textTransformer)

    End Function

    <Extension>
    Public Function StartsWithAny(ByVal text As String, ParamArray prefixes As String()) As Boolean
                ' The cast makes overload resolution choose the IEnumerable version rather than
                ' this method again.
                Return text.StartsWithAny(CType(prefixes, IEnumerable(Of String)))
    End Function

    <Extension>
    Public Function StartsWithAny(ByVal text As String, ByVal prefixes As IEnumerable(Of String)) As Boolean
                ' Ordinal, case-sensitive test; an empty prefix list gives False, while an
                ' empty-string prefix matches any text.
                Return _
                    prefixes.Any(
                        Function(p) text.StartsWith(p, StringComparison.Ordinal))
    End Function

    <Extension>
    Public Function EndsWithAny(ByVal text As String, ParamArray suffixes As String()) As Boolean
                Return text.EndsWithAny(CType(suffixes, IEnumerable(Of String)))
    End Function

    <Extension>
    Public Function EndsWithAny(ByVal text As String, ByVal suffixes As IEnumerable(Of String)) As Boolean
                Return _
                    suffixes.Any(
                        Function(p) text.EndsWith(p, StringComparison.Ordinal))
    End Function

    <Extension>
    Public Function ContainsAny(ByVal text As String, ParamArray keywords As String()) As Boolean
                Return text.ContainsAny(CType(keywords, IEnumerable(Of String)))
    End Function

    <Extension>
    Public Function ContainsAny(ByVal text As String, ByVal keywords As IEnumerable(Of String)) As Boolean
                Return _
                    keywords.Any(Function(w) text.Contains(w))
    End Function

    <Extension>
    Public Function StartsWithIgnoreCase(ByVal text As String, ByVal keyword As String) As Boolean
    Return _
        text.StartsWith(keyword, StringComparison.OrdinalIgnoreCase)
    End Function

    <Extension>
    Public Function EndsWithIgnoreCase(ByVal text As String, ByVal keyword As String) As Boolean
    Return _
        text.EndsWith(keyword, StringComparison.OrdinalIgnoreCase)
    End Function

    <Extension>
    Public Function ContainsIgnoreCase(ByVal text As String, ByVal keyword As String) As Boolean
    ' Searches case-insensitively through the invariant culture's CompareInfo; IndexOf gives -1
    ' when the keyword is absent, so any index of 0 or more counts as found.
    Return System.Globalization.CultureInfo.InvariantCulture.CompareInfo.IndexOf(text, keyword, System.Globalization.CompareOptions.IgnoreCase) >= 0
    End Function

    <Extension>
    Public Function GetSectionBetween(ByVal text As String, ByVal beginMarker As String, ByVal endMarker As String) As String

    ' Cuts as many characters off each end as the markers are long, without checking that the
    ' markers are there. "<<abc>>" with "<<" and ">>" gives Substring(2, 7 - 2 - 2) = "abc". Text
    ' shorter than both markers together makes Substring throw ArgumentOutOfRangeException.
    Return _
        text.Substring(beginMarker.Length, text.Length - endMarker.Length - beginMarker.Length)
    End Function

  End Module

End Namespace
