''' <summary>
''' Checks the text and file helpers against exact expected strings. The cases cover unique file
''' naming in a fresh temporary folder, whitespace handling, prefix and suffix matching, and section
''' extraction. They also cover multi-line composition from XML literals and the two
''' SOAPMessageTrimmer subclasses.
''' </summary>
Public Class TextAndFileTests

  <Fact>
  Public Sub ToUniqueFilePath_KeepsAFreeNameAndNumbersATakenOne()
    Dim dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
    Dim report = Path.Combine(dir, "report.pdf")

    Assert.Equal(report, FileFuncs.ToUniqueFilePath(report))
    File.WriteAllText(report, "")
    ' A taken name gets _1 before the extension, then _2 once that is taken too.
    Assert.Equal(Path.Combine(dir, "report_1.pdf"), FileFuncs.ToUniqueFilePath(report))
    File.WriteAllText(Path.Combine(dir, "report_1.pdf"), "")
    Assert.Equal(Path.Combine(dir, "report_2.pdf"), FileFuncs.ToUniqueFilePath(report))
    Directory.Delete(dir, True)
  End Sub

  <Fact>
  Public Sub TextExtensions_WhiteSpaceMatchingAndSections()
    ' A run of several whitespace characters becomes one space, while a single tab stays as it is.
    Assert.Equal("a b" + vbTab + "c", ("a " + vbTab + vbLf + " b" + vbTab + "c").ShrinkWhiteSpaces())
    Assert.Equal("none", "  ".IfIsNullOrWhiteSpace("none"))
    Assert.Equal("x", "x".IfIsNullOrWhiteSpace("none"))
    Assert.Equal(3, "abc".IfNotWhiteSpace(Function(t) t.Length, -1))
    Assert.Equal(-1, " ".IfNotWhiteSpace(Function(t) t.Length, -1))
    Assert.Null(" ".IfNotWhiteSpace(Function(t) t.ToUpper()))
    Assert.Equal("ABC", "abc".IfNotWhiteSpace(Function(t) t.ToUpper()))

    Assert.True("SELECT x".StartsWithAny("INSERT", "SELECT"))
    ' The plain Any checks are case-sensitive; the IgnoreCase ones are not.
    Assert.False("select x".StartsWithAny("SELECT"))
    Assert.False("abc".StartsWithAny(New String() {}))
    Assert.True("file.vb".EndsWithAny(".cs", ".vb"))
    Assert.False("file.VB".EndsWithAny(".vb"))
    Assert.True("a needle".ContainsAny("hay", "needle"))
    Assert.False("a needle".ContainsAny("NEEDLE"))
    Assert.True("SELECT".StartsWithIgnoreCase("sel"))
    Assert.True("File.VB".EndsWithIgnoreCase(".vb"))
    Assert.True("a Needle b".ContainsIgnoreCase("nEEDLE"))
    Assert.False("abc".ContainsIgnoreCase("d"))

    Assert.Equal("abc", "[abc]".GetSectionBetween("[", "]"))
    Assert.Equal("bc", "<<bc>".GetSectionBetween("<<", ">"))
    ' A missing closing marker throws ArgumentOutOfRangeException.
    Assert.Throws(Of ArgumentOutOfRangeException)(Function() "[".GetSectionBetween("[", "]"))
  End Sub

  <Fact>
  Public Sub Compose_JoinsLinesKeepsAliasesAndTrimsWordsOnRequest()
    Dim query = <sql>
SELECT  a
[alias]

FROM t
</sql>
    Dim nl = Environment.NewLine

    ' The literal's first and blank lines come back as Environment.NewLine, while other line ends
    ' stay vbLf. TrimLines leaves this query unchanged, double space included, yet below it turns
    ' a space-and-tab run into one space.
    Assert.Equal(nl + "SELECT  a" + vbLf + "[alias]" + vbLf + nl + "FROM t" + vbLf, SQLQueryText.Compose(query))
    Assert.Equal(nl + "SELECT  a" + vbLf + "[alias]" + vbLf + nl + "FROM t" + vbLf,
                 MultiLineText.Compose(query, MultilineTextOptions.TrimLines))
    Dim tabbed = New XElement("q", "a " + vbTab + "b ")
    Assert.Equal(nl + "a b " + vbLf, MultiLineText.Compose(tabbed, MultilineTextOptions.TrimLines))
    Assert.Equal(nl + "a " + vbTab + "b " + vbLf, MultiLineText.Compose(tabbed))
  End Sub

  <Fact>
  Public Sub SOAPMessageTrimmers_DropEmptyElementsOfTheirNamespaceOrKeepAll()
    Dim message = "<ns1:get><ns1:a/><ns1:b /><ns1:c></ns1:c><ns1:d>1</ns1:d><ns1:e><ns1:f/></ns1:e><x/></ns1:get>"
    Dim trimmer8 As SOAPMessageTrimmer = New SOAPMessageTrimmer8()

    ' Empty ns1 elements go, whether written <x/>, <x /> or <x></x>; e goes once its only child f
    ' is removed, while the non-empty d and the unprefixed x stay.
    Assert.Equal("<ns1:get><ns1:d>1</ns1:d><x/></ns1:get>", trimmer8.TrimMessage(message))
    Assert.Null(trimmer8.TrimMessage(Nothing))
    Assert.Equal("", trimmer8.TrimMessage(""))
    ' SOAPMessageTrimmer10 returns this message unchanged.
    Assert.Equal(message, New SOAPMessageTrimmer10().TrimMessage(message))
  End Sub

End Class
