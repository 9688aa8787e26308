' Each test runs the built program under Mono, as a user starts it, in a fresh folder that
' holds a copy of stubs/merged, and reads what it printed and wrote.
Public Class ProgramRunTests
    ''' <summary>
    ''' Both paths come from AssemblyMetadataAttribute entries on the test assembly, so they are
    ''' fixed when the static fields are first read.
    ''' </summary>
    Private Shared ReadOnly Exe As String = Setting("Exe")
    Private Shared ReadOnly Stubs As String = Setting("Stubs")

    ''' <summary>
    ''' Returns the value of the first metadata attribute whose key matches; First throws
    ''' InvalidOperationException if no attribute has that key.
    ''' </summary>
    Private Shared Function Setting(key As String) As String
        Return GetType(ProgramRunTests).Assembly.GetCustomAttributes(Of AssemblyMetadataAttribute)().First(Function(a) a.Key = key).Value
    End Function

    ''' <summary>
    ''' Creates a uniquely named folder under the temp path, which is never deleted afterwards. With
    ''' withCorpus False it stays empty, which the missing-corpus test relies on. Otherwise every
    ''' top-level file of Stubs is copied flat into a "merged" subfolder; subfolders of Stubs are
    ''' not copied.
    ''' </summary>
    Private Shared Function NewFolder(Optional withCorpus As Boolean = True) As String
        Dim folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        If withCorpus Then
            Directory.CreateDirectory(Path.Combine(folder, "merged"))
            For Each f In Directory.GetFiles(Stubs)
                File.Copy(f, Path.Combine(folder, "merged", Path.GetFileName(f)))
            Next
        End If
        Return folder
    End Function

    ' Starts the program in folder with standard input closed and returns what it printed.
    Private Shared Function Run(folder As String) As String
        ' The path is wrapped in quotes so that a path containing spaces reaches Mono as one
        ' argument.
        Dim start As New ProcessStartInfo("mono", """" & Exe & """") With {
            .WorkingDirectory = folder, .UseShellExecute = False,
            .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True}
        ' Mono's IOMAP setting lets the program match file names without regard to letter case and
        ' accept backslash separators.
        start.Environment("MONO_IOMAP") = "all"
        Using p = Process.Start(start)
            ' Closing standard input makes any read by the program hit end of stream at once
            ' instead of waiting for a user.
            p.StandardInput.Close()
            ' Standard error is drained in the background and discarded, so a full error pipe
            ' cannot stall the program while standard output is being read.
            p.StandardError.ReadToEndAsync()
            ' Output is read to its end before waiting for exit; waiting first could deadlock once
            ' the output pipe buffer fills.
            Dim printed = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return printed
        End Using
    End Function

    ' Every term of the stand-in corpus, with its synset.
    Private Shared Function StubTerms() As List(Of XElement)
        ' Terms are looked up below each synset element, and callers reach the synset through
        ' t.Parent.Parent, so every term sits two levels under its synset. Only the .xml files of
        ' Stubs are read here.
        Return (From f In Directory.GetFiles(Stubs, "*.xml")
                From t In XElement.Load(f).Elements("synset").Descendants("term")
                Select t).ToList()
    End Function

    ''' <summary>
    ''' Yields the text of each direct child with that name, in document order, or an empty array
    ''' when there is none.
    ''' </summary>
    Private Shared Function Values(entry As XElement, name As String) As String()
        Return entry.Elements(name).Select(Function(e) e.Value).ToArray()
    End Function

    <Fact>
    Public Sub WithoutMergedItAsksForTheCorpus()
        Dim folder = NewFolder(False)
        Dim printed = Run(folder)
        Assert.Contains("Please download the file ""WordNet-3.0-glosstag.zip""", printed)
        Assert.DoesNotContain("Please unzip", printed)

        ' An empty file is enough, since only the file's presence switches the message from
        ' download to unzip.
        File.WriteAllText(Path.Combine(folder, "WordNet-3.0-glosstag.zip"), "")
        printed = Run(folder)
        Assert.Contains("Please unzip the file ""WordNet-3.0-glosstag.zip"" and put the folder ""merged""", printed)
        Assert.DoesNotContain("Please download", printed)
    End Sub

    <Fact>
    Public Sub WrongfullyHoldsOneEntryPerTerm()
        Dim folder = NewFolder()
        Run(folder)
        ' Each term and each written entry becomes "headword|gloss|pos". Both lists are sorted
        ' ordinally, so they are compared as multisets and duplicates must match in number too.
        Dim expected = StubTerms().Select(Function(t) t.Value & "|" & t.Parent.Parent.Element("gloss").Element("orig").Value & "|" & t.Parent.Parent.@pos).OrderBy(Function(s) s, StringComparer.Ordinal)
        Dim written = XElement.Load(Path.Combine(folder, "Wrongfully.xml")).Elements("entry").Select(Function(e) e.Element("hw").Value & "|" & e.Element("orig").Value & "|" & e.Element("pos").Value).OrderBy(Function(s) s, StringComparer.Ordinal)
        Assert.Equal(expected, written)
    End Sub

    <Fact>
    Public Sub RightfullySplitsDefinitionsExamplesAndSynonyms()
        Dim folder = NewFolder()
        Dim printed = Run(folder)
        Dim entries = XElement.Load(Path.Combine(folder, "rightfully.xml")).Elements("entry").ToList()
        Dim terms = StubTerms().Count
        ' The trailing line feed keeps a count such as 12 from matching the start of 123.
        Assert.Contains("The number of terms in original wordnet files are " & terms & vbLf, printed)
        Assert.Contains("The number of terms in rightfully.xml are " & entries.Count & vbLf, printed)
        Assert.Equal(terms, entries.Count)
        ' Each entry must carry neither orig nor syn elements.
        Assert.All(entries, Sub(e) Assert.Empty(e.Elements("orig").Concat(e.Elements("syn"))))

        ' Single throws when a headword is missing or appears more than once, so each looked-up
        ' headword must have exactly one entry.
        Dim entry = Function(hw As String) entries.Single(Function(e) e.Element("hw").Value = hw)
        ' The first example follows a colon; the second one holds another synonym.
        Dim transmogrify = entry("transmogrify")
        Assert.Equal("v", transmogrify.Element("pos").Value)
        Assert.Equal("change the form or nature of, often in a strange way:", transmogrify.Element("def").Value)
        Assert.Equal({" ""the spell would transmogrify the cat into a lamp"""}, Values(transmogrify, "q"))
        Assert.Equal({"metamorphose", "transform"}, Values(transmogrify, "term"))
        Assert.Equal({" ""a new coat can transform a room"""}, Values(entry("transform"), "q"))
        ' Examples after semicolons: the one without the headword is dropped.
        Assert.Equal({" ""he was wrongfully held for a week"""}, Values(entry("wrongfully"), "q"))
        Dim unjustly = entry("unjustly")
        Assert.Equal("in an unfair or unlawful manner", unjustly.Element("def").Value)
        Assert.Empty(unjustly.Elements("q"))
        Assert.Equal({"wrongfully"}, Values(unjustly, "term"))
    End Sub

    <Fact>
    Public Sub WordleyWritesOneLinePerHeadwordOfEachPos()
        Dim folder = NewFolder()
        Dim printed = Run(folder)
        Dim lines = Function(name As String) File.ReadAllLines(Path.Combine(folder, "wordleyFiles", name))
        ' A headword found in two synsets of the same pos gets a single line, with its definitions
        ' joined by ";". An entry without an example ends in two spaces, and an example follows
        ' three spaces.
        Assert.Equal({
            "transmogrify|change the form or nature of, often in a strange way:   ""the spell would transmogrify the cat into a lamp""",
            "metamorphose|change the form or nature of, often in a strange way:  ;undergo a change of shape or form   ""tadpoles metamorphose into frogs""",
            "transform|change the form or nature of, often in a strange way:   ""a new coat can transform a room""",
            "transfigure|undergo a change of shape or form  "}, lines("data_VRB.txt"))
        Assert.Equal({
            "wrongfully|in an unfair or unlawful manner   ""he was wrongfully held for a week""",
            "unjustly|in an unfair or unlawful manner  "}, lines("data_ADV.txt"))
        Assert.Equal({
            "dorsal|a fin on the back of a fish or whale   ""only the dorsal showed above the waves""",
            "dorsal_fin|a fin on the back of a fish or whale  "}, lines("data_NOUN.txt"))
        ' The synset with pos "s" (Dorsal, back) is in none of them.
        Assert.Equal({
            "dorsal|facing away from the stem of a plant   ""the dorsal side of a leaf is paler""",
            "abaxial|facing away from the stem of a plant  "}, lines("data_ADJ.txt"))
        ' The count printed equals the number of terms, not the number of lines written.
        Assert.Contains("The number of definitions saved into wordley are " & StubTerms().Count & vbLf, printed)
    End Sub

    <Fact>
    Public Sub HtmlWritesOnePagePerHeadwordAndItsIndex()
        Dim folder = NewFolder()
        Run(folder)
        Dim files = Path.Combine(folder, "WordnetFiles")
        ' Exactly 148 folders, named 000 to 147, must exist no matter how few pages the corpus
        ' fills.
        Assert.Equal(Enumerable.Range(0, 148).Select(Function(n) n.ToString("000")),
                     Directory.GetDirectories(files).Select(Function(d) Path.GetFileName(d)).OrderBy(Function(s) s, StringComparer.Ordinal))
        Assert.Equal("stylesheet", XElement.Load(Path.Combine(files, "wn.xsl")).Name.LocalName)

        ' A function rather than a list, so each call sees the files as they stand after deletions
        ' and reruns. The index file is left out.
        Dim pages = Function() Directory.GetFiles(files, "*.xml", SearchOption.AllDirectories).Where(Function(f) Path.GetFileName(f) <> "WNdicty.xml").ToList()
        ' ToDictionary throws on a repeated key, so the index must name each headword once.
        Dim index = XElement.Load(Path.Combine(files, "WNdicty.xml")).Elements("p").ToDictionary(Function(p) p.Element("k").Value, Function(p) p.Element("v").Value)
        ' Grouping by lowercase means headwords that differ only in letter case share one page.
        Dim byHeadword = StubTerms().GroupBy(Function(t) t.Value.ToLower()).ToList()
        Assert.Equal(byHeadword.Select(Function(g) g.Key).OrderBy(Function(s) s), index.Keys.OrderBy(Function(s) s))
        Assert.Equal(byHeadword.Count, pages().Count)
        For Each headword In byHeadword
            Dim number = index(headword.Key)
            ' The first three characters of a page number name its folder, for example a number
            ' starting "007" lives in folder 007.
            Dim page = XDocument.Load(Path.Combine(files, number.Substring(0, 3), number & ".xml"))
            ' Each page must hold exactly one processing instruction, pointing at the stylesheet
            ' one folder up.
            Assert.Equal("type=""text/xsl"" href=""../wn.xsl""", page.Nodes().OfType(Of XProcessingInstruction)().Single().Data)
            Assert.Equal(headword.Key, page.Root.Element("meta").Element("title").Value.ToLower())
            ' Each synset of the headword, under any pos or letter case, is an entry of its page.
            Assert.Equal(headword.Select(Function(t) t.Parent.Parent.@pos).OrderBy(Function(s) s),
                         page.Root.Element("body").Elements("entry").Select(Function(e) e.Element("pos").Value).OrderBy(Function(s) s))
        Next

        ' While WNdicty.xml exists no page is built; without it they are built again.
        For Each f In pages()
            ' Only the pages are deleted, and the index is kept.
            File.Delete(f)
        Next
        Run(folder)
        Assert.Empty(pages())
        ' With the index removed, the next run rebuilds every page.
        File.Delete(Path.Combine(files, "WNdicty.xml"))
        Run(folder)
        Assert.Equal(byHeadword.Count, pages().Count)
    End Sub
End Class
