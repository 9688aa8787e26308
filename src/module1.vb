' Turns the XML gloss files in the merged folder into dictionary outputs. All paths are built on
' the working directory, and three module-level counters are shared for a final report. wrongfully
' and Rightfully flatten every synset term into an entry; Rightfully also splits each raw gloss
' into a def and headword-bearing q examples, lists synonyms and saves rightfully.xml.
' WordleyFiles and CreateWordnetFiles each reload that file, consume its entries one by one and
' merge repeated headwords. They write four text files by part of speech and numbered XML pages
' with an index, and both need rightfully.xml and the folders from buildDirectories to exist
' first.
Imports System
Imports System.Collections.Generic
Imports System.Text
Imports System.Linq
Imports System.Xml.Linq
Imports System.Xml
Imports System.IO
Imports System.Threading

Module Module1
    ''' <summary>
    ''' Working directory captured once, with a trailing backslash; every input and output path
    ''' appends a relative name to it, so starting the program from another folder changes where
    ''' merged is looked for and where every output lands.
    ''' </summary>
    Dim whereiam As String = My.Computer.FileSystem.CurrentDirectory & "\"
    ''' <summary>
    ''' Accumulated across all source files in Rightfully and only reported by Main; nothing resets
    ''' it.
    ''' </summary>
    Dim originalTermCount As Integer = 0

    ''' <summary>
    ''' rightfullyTermCount is set once by Rightfully; wordleyDefinitionCount grows on a pool thread
    ''' in WordleyFiles but is read by Main only after the wait in Wordley has returned.
    ''' </summary>
    Dim rightfullyTermCount, wordleyDefinitionCount As Integer
    Sub Main()
        ' Rightfully writes rightfully.xml and, through buildDirectories, the folders that Wordley
        ' and HTML write into; both read rightfully.xml.
        wrongfully()
        Rightfully()
        Wordley()
        ' HTML reads rightfully.xml again on its own and does nothing when the index file from an
        ' earlier run is already present.
        HTML()

        ' The counters measure different things: raw term elements in the sources, entries after
        ' flattening, and every entry WordleyFiles consumed, including ones merged into an earlier
        ' line or dropped for an unlisted part of speech, so the last is not the number of lines
        ' written.
        Console.WriteLine("The number of terms in original wordnet files are " & originalTermCount)
        Console.WriteLine("The number of terms in rightfully.xml are " & rightfullyTermCount)
        Console.WriteLine("The number of definitions saved into wordley are " & wordleyDefinitionCount)

        ' Waits for Enter so the report stays visible in the console window.
        Console.ReadLine()
    End Sub

    ''' <summary>
    ''' Builds Wrongfully.xml as a raw flattening, one entry per term with the headword, the
    ''' untouched orig gloss and the pos code, without the synonym list or the def and example split
    ''' that Rightfully performs.
    ''' </summary>
    Private Sub wrongfully()
        buildDirectories()
        Console.WriteLine("Processing the ""merged"" folder to create the ""wrong"" file.")
        Dim wrongStuff = <wordnet></wordnet>
        ' Only top-level *.xml files are read; subfolders are ignored, and GetFiles throws if
        ' merged does not exist.
        For Each name As String In My.Computer.FileSystem.GetFiles(whereiam & "merged", FileIO.SearchOption.SearchTopLevelOnly, "*.xml")
            Dim xfile = XElement.Load(name)
            ' Each term sits one level below its synset, so term.Parent.Parent is the synset that
            ' carries the pos attribute and the gloss elements.
            For Each term In xfile.Elements("synset").Descendants("term")
                ' A synset with several terms yields one entry per term, each carrying the same
                ' gloss, so one synset with three terms becomes three entries.
                Dim entry = _
                    <entry>
                        <hw><%= term.Value %></hw>
                        <%= term.Parent.Parent.Elements("gloss").Elements("orig") %>
                        <pos><%= term.Parent.Parent.Attribute("pos").Value %></pos>
                    </entry>
                wrongStuff.Add(entry)
                ' Echoes the source synset and the built entry for a fixed handful of sample
                ' headwords so the stages can be compared by eye; these checks do not change the
                ' output.
                If entry.Descendants("hw").Value = "wrongfully" Then
                    Console.WriteLine(term.Parent.Parent.ToString & vbCrLf)
                    Console.WriteLine(entry.ToString & vbCrLf)
                End If
                If entry.Descendants("hw").Value = "transmogrify" Then
                    Console.WriteLine(term.Parent.Parent.ToString & vbCrLf)
                    Console.WriteLine(entry.ToString & vbCrLf)
                End If
                If entry.Descendants("hw").Value = "metamorphose" Then
                    Console.WriteLine(term.Parent.Parent.ToString & vbCrLf)
                    Console.WriteLine(entry.ToString & vbCrLf)
                End If
                If entry.Descendants("hw").Value = "transfigure" Then
                    Console.WriteLine(term.Parent.Parent.ToString & vbCrLf)
                    Console.WriteLine(entry.ToString & vbCrLf)
                End If
                If entry.Descendants("hw").Value = "dorsal" Then
                    Console.WriteLine(term.Parent.Parent.ToString & vbCrLf)
                    Console.WriteLine(entry.ToString & vbCrLf)
                End If
            Next
        Next
        ' Save replaces any existing Wrongfully.xml.
        wrongStuff.Save(whereiam & "Wrongfully.xml")
        Console.WriteLine("The ""wrong"" file, ""Wrongfully.xml"" has been created.")
    End Sub

    ''' <summary>
    ''' Builds rightfully.xml, in which each entry ends up with hw, pos, one def, zero or more q
    ''' examples and term children for the other members of its synset; the raw orig and the syn
    ''' wrapper are removed before saving.
    ''' </summary>
    Private Sub Rightfully()
        buildDirectories()
        Console.WriteLine("Processing the ""merged"" folder to create the ""right"" file.")
        Dim RightFile = <wordnet></wordnet>

        For Each name As String In My.Computer.FileSystem.GetFiles(whereiam & "merged", FileIO.SearchOption.SearchTopLevelOnly, "*.xml")
            ' Prints the file name relative to merged, for example a path ending in
            ' merged\data.noun.xml prints as \data.noun.xml.
            Console.WriteLine("Processing the file: " & name.Replace(whereiam & "merged", "") & vbCrLf)
            Dim xfile = XElement.Load(name)
            ' Counts every term in the source file, before grouping, for comparison with
            ' rightfullyTermCount.
            originalTermCount += xfile.Descendants("term").Count

            For Each term In xfile.Elements("synset").Descendants("term")
                ' syn holds every term of the same synset, the headword included; the headword is
                ' filtered out when synonyms are moved up below.
                Dim entry As XElement = _
                    <entry>
                        <hw><%= term.Value %></hw>
                        <syn><%= term.Parent.Elements("term") %></syn>
                        <%= term.Parent.Parent.Elements("gloss").Elements("orig") %>
                        <pos><%= term.Parent.Parent.Attribute("pos").Value %></pos>
                    </entry>
                RightFile.Add(entry)
            Next
            ' The query runs over the whole accumulated document, not only the current file;
            ' because every processed orig is removed at the end of its iteration, only glosses
            ' added from the current file remain to be processed.
            Dim origs = RightFile.Descendants("entry").Elements("orig")

            For Each orig In origs
                ' Inserts a semicolon before each quotation that follows a colon, comma or closing
                ' parenthesis, so the split below separates definition text from quoted examples;
                ' for instance in an unjust manner: "he was wrongfully accused" becomes in an
                ' unjust manner:; "he was wrongfully accused".
                Dim marked As String = orig.Value.Replace("`", "'").Replace(":""", ":; """).Replace(": """, ":; """).Replace(") """, ") ; """).Replace(", """, ", ; """).Replace(")""", ") ; """)
                ' Existing semicolons in the gloss also split here, so wrongly; "he was wrongfully
                ' accused" gives the pieces wrongly and the quoted sentence with a leading space.
                Dim pieces() As String = marked.Split(";")
                Dim definition As String = ""
                For Each piece In pieces
                    ' A piece starting with a space and a quote is an example; every other piece
                    ' is definition text, rejoined with a comma and space, so the definition keeps
                    ' any trailing colon left from the marking step.
                    If Not piece.StartsWith(" """) Then
                        If Not definition = "" Then
                            definition += ", "
                        End If
                        definition = definition + piece
                        ' SetElementValue creates def on the first definition piece and overwrites
                        ' it with the growing joined text afterwards, so the final def holds all
                        ' non-example pieces in order.
                        orig.Parent.SetElementValue("def", definition)
                    Else
                        ' An example is kept only when it contains this entry's headword as a
                        ' case-sensitive substring; when two synset members share a gloss, a
                        ' quotation that mentions only one of them is attached only to that
                        ' member's entry.
                        If piece.Contains(orig.Parent.Elements("hw").Value) Then
                            Dim example As XElement = <q><%= piece %></q>
                            orig.Parent.Add(example)
                        End If
                    End If

                    Dim entry = orig.Parent
                    ' Same sample-headword echo as in wrongfully, showing the entry as it is
                    ' rebuilt piece by piece.
                    If entry.Descendants("hw").Value = "wrongfully" Then
                        Console.WriteLine(entry.ToString & vbCrLf)
                    End If
                    If entry.Descendants("hw").Value = "transmogrify" Then
                        Console.WriteLine(entry.ToString & vbCrLf)
                    End If
                    If entry.Descendants("hw").Value = "metamorphose" Then
                        Console.WriteLine(entry.ToString & vbCrLf)
                    End If
                    If entry.Descendants("hw").Value = "transfigure" Then
                        Console.WriteLine(entry.ToString & vbCrLf)
                    End If

                    ' Copies synonym terms other than the headword directly under the entry and
                    ' drops the syn wrapper, so the saved entry lists synonyms as term children
                    ' that the stylesheet renders; later pieces find no syn left.
                    For Each synonym In orig.Parent.Elements("syn").Elements("term")
                        If Not synonym.Value = orig.Parent.Elements("hw").Value Then
                            orig.Parent.Add(synonym)
                        End If
                        orig.Parent.Elements("syn").Remove()
                    Next
                Next
                ' Removing the processed orig keeps the raw gloss out of the saved file and
                ' excludes it from the next file's pass over origs.
                orig.Remove()
            Next
        Next
        ' Saved once after every source file has been processed, so an exception in any file
        ' leaves no rightfully.xml from this run.
        RightFile.Save(whereiam & "rightfully.xml")
        ' rightfullyTermCount counts headwords after the build, one per entry.
        rightfullyTermCount = RightFile.Descendants("hw").Count
        Console.WriteLine("The ""right"" file, ""rightfully.xml"" has been created.")
    End Sub

    Private Sub TestRightfully()
    End Sub

    ''' <summary>
    ''' Runs WordleyFiles on a pool thread but blocks until it finishes, so the stages still run
    ''' strictly one after another.
    ''' </summary>
    Public Sub Wordley()
        Console.WriteLine("Starting the build on the Wordley files...")
        ' The event is passed as the work item's state; WordleyFiles sets it as its last step,
        ' which releases WaitOne below.
        Dim are As New AutoResetEvent(False)
        ThreadPool.QueueUserWorkItem(AddressOf WordleyFiles, are)
        are.WaitOne()
        Console.WriteLine("The Wordley files have been created.")
    End Sub

    ''' <summary>
    ''' Writes the four pipe-separated text files in wordleyFiles, one line per distinct headword
    ''' within a part of speech, with repeated headwords merged into that line.
    ''' </summary>
    Sub WordleyFiles(ByVal state As Object)
        Dim i As Integer = 1
        ' One dictionary per part of speech, keyed by headword plus a pipe, so the same word as
        ' noun and verb lands in separate files.
        Dim adjD As IDictionary(Of String, String) = New Dictionary(Of String, String)
        Dim advD As IDictionary(Of String, String) = New Dictionary(Of String, String)
        Dim verbD As IDictionary(Of String, String) = New Dictionary(Of String, String)
        Dim nounD As IDictionary(Of String, String) = New Dictionary(Of String, String)
        Dim advString As New StringBuilder()
        Dim adjString As New StringBuilder()
        Dim nounString As New StringBuilder()
        Dim verbString As New StringBuilder()
        ' Loads its own copy of rightfully.xml; entries are removed only from this in-memory copy,
        ' never from the file.
        Dim rightfullyXml As XElement = XElement.Load(whereiam & "rightfully.xml")
        Dim pageNumber As String = "000000"
        ' Consumes entries from the front: each pass reads the first remaining entry and removes
        ' it at the end, so the loop ends once none are left.
        While rightfullyXml.Descendants("entry").Count <> 0
            Dim entry = rightfullyXml.Descendants("entry").First
            Dim entryText As String = entry.Descendants("hw").Value.ToLower
            wordleyDefinitionCount += entry.Descendants("hw").Count
            Select Case i.ToString.Length
                Case 1
                    pageNumber = "00000" & i
                Case 2
                    pageNumber = "0000" & i
                Case 3
                    pageNumber = "000" & i
                Case 4
                    pageNumber = "00" & i
                Case 5
                    pageNumber = "0" & i
                Case 6
                    pageNumber = i
            End Select
            Try
                ' The trailing pipe becomes the separator between headword and text when key and
                ' value are concatenated for output, as in dorsal| followed by the definition.
                Dim headwordKey As String = entry.Elements("hw").Value & "|"

                Dim pos As String = entry.Elements("pos").Value

                Dim def As String = entry.Elements("def").Value & " "

                ' Examples are appended after a single leading space with no separator between
                ' them; with def belonging to the back and no q elements, wordDef is belonging to
                ' the back followed by two spaces.
                Dim ex As String = " "
                Try
                    For Each quote In entry.Elements("q")
                        ex = ex + quote.Value
                    Next
                Catch ex1 As Exception
                    ex = ""
                End Try
                Dim wordDef As String = def & ex

                If headwordKey.Contains("wrongfully") Then
                    Console.WriteLine(headwordKey & wordDef & vbCrLf)
                End If
                If headwordKey.Contains("transmogrify") Then
                    Console.WriteLine(headwordKey & wordDef & vbCrLf)
                End If
                If headwordKey.Contains("metamorphose") Then
                    Console.WriteLine(headwordKey & wordDef & vbCrLf)
                End If
                If headwordKey.Contains("transfigure") Then
                    Console.WriteLine(headwordKey & wordDef & vbCrLf)
                End If
                If headwordKey.Contains("dorsal") Then
                    Console.WriteLine(headwordKey & wordDef & vbCrLf)
                End If

                ' Dictionary.Add throws ArgumentException when the key is already present, which
                ' sends control to the Catch block where repeated headwords are merged; a pos
                ' outside r, a, n and v is neither stored nor counted in i.
                If pos = "r" Then
                    advD.Add(headwordKey, wordDef)
                ElseIf pos = "a" Then
                    adjD.Add(headwordKey, wordDef)
                ElseIf pos = "n" Then
                    nounD.Add(headwordKey, wordDef)
                ElseIf pos = "v" Then
                    verbD.Add(headwordKey, wordDef)
                End If
                ' i advances only when an entry was stored without error.
                i = i + 1

            Catch ex2 As Exception
                ' Recomputes the key and text because the locals declared in the Try block are out
                ' of scope here.
                Dim headwordKey As String = entry.Elements("hw").Value & "|"

                Dim pos As String = entry.Elements("pos").Value

                Dim def As String = entry.Elements("def").Value & " "

                Dim ex As String = " "
                Try
                    For Each quote In entry.Elements("q")
                        ex = ex + quote.Value
                    Next
                Catch ex3 As Exception
                    ex = ""
                End Try
                Dim wordDef As String = def & ex

                If headwordKey.Contains("wrongfully") Then
                    Console.WriteLine(headwordKey & wordDef & vbCrLf)
                End If
                If headwordKey.Contains("transmogrify") Then
                    Console.WriteLine(headwordKey & wordDef & vbCrLf)
                End If
                If headwordKey.Contains("metamorphose") Then
                    Console.WriteLine(headwordKey & wordDef & vbCrLf)
                End If
                If headwordKey.Contains("transfigure") Then
                    Console.WriteLine(headwordKey & wordDef & vbCrLf)
                End If
                If headwordKey.Contains("dorsal") Then
                    Console.WriteLine(headwordKey & wordDef & vbCrLf)
                End If

                ' When the key already exists in the dictionary for this part of speech, the new
                ' text is appended after a semicolon, so a second noun entry for dorsal turns its
                ' value into the first text, a semicolon and the second text.
                Dim wordDef2 As String = ""

                If pos = "r" Then
                    If advD.TryGetValue(headwordKey, wordDef2) Then
                        advD(headwordKey) = wordDef2 & ";" & wordDef
                    End If
                ElseIf pos = "a" Then
                    If adjD.TryGetValue(headwordKey, wordDef2) Then
                        adjD(headwordKey) = wordDef2 & ";" & wordDef
                    End If
                ElseIf pos = "n" Then
                    If nounD.TryGetValue(headwordKey, wordDef2) Then
                        nounD(headwordKey) = wordDef2 & ";" & wordDef
                    End If
                ElseIf pos = "v" Then
                    If verbD.TryGetValue(headwordKey, wordDef2) Then
                        verbD(headwordKey) = wordDef2 & ";" & wordDef
                    End If
                End If

            End Try
            ' Runs after both branches, so every entry is removed once whether it was added,
            ' merged or skipped.
            entry.Remove()
        End While
        Dim y As Integer = 0
        ' Each output line is the key followed by its merged text, for example dorsal|belonging to
        ' the back followed by two spaces.
        Dim keys4 As ICollection(Of String) = verbD.Keys
        For Each key4 As String In keys4
            Dim value4 As String = key4 & verbD(key4)
            verbString.AppendLine(value4)
        Next
        ' Drops the line break added by the final AppendLine. If the dictionary is empty, the
        ' length is 0 and Remove throws.
        y = verbString.Length
        verbString.Remove(y - Environment.NewLine.Length, Environment.NewLine.Length)
        ' This StreamWriter constructor replaces any existing file at that path.
        Using sw4 As New IO.StreamWriter(whereiam & "wordleyFiles\data_VRB.txt")
            sw4.Write(verbString.ToString)
            Console.WriteLine("The file wordleyFiles\data_VRB.txt has been created.")
        End Using

        ' Adverbs, nouns and adjectives follow the same build, trim and write steps as verbs, each
        ' into its own file.
        Dim keys As ICollection(Of String) = advD.Keys
        For Each key As String In keys
            Dim value As String = key & advD(key)
            advString.AppendLine(value)
        Next
        y = advString.Length
        advString.Remove(y - Environment.NewLine.Length, Environment.NewLine.Length)
        Using sw As New IO.StreamWriter(whereiam & "wordleyFiles\data_ADV.txt")
            sw.Write(advString.ToString)
            Console.WriteLine("The file wordleyFiles\data_ADV.txt has been created.")
        End Using

        Dim keys3 As ICollection(Of String) = nounD.Keys
        For Each key3 As String In keys3
            Dim value3 As String = key3 & nounD(key3)
            nounString.AppendLine(value3)
        Next
        y = nounString.Length
        nounString.Remove(y - Environment.NewLine.Length, Environment.NewLine.Length)
        Using sw3 As New IO.StreamWriter(whereiam & "wordleyFiles\data_NOUN.txt")
            sw3.Write(nounString.ToString)
            Console.WriteLine("The file wordleyFiles\data_NOUN.txt has been created.")
        End Using

        Dim keys2 As ICollection(Of String) = adjD.Keys
        For Each key2 As String In keys2
            Dim value2 As String = key2 & adjD(key2)
            adjString.AppendLine(value2)
        Next
        y = adjString.Length
        adjString.Remove(y - Environment.NewLine.Length, Environment.NewLine.Length)
        Using sw2 As New IO.StreamWriter(whereiam & "wordleyFiles\data_ADJ.txt")
            sw2.Write(adjString.ToString)
            Console.WriteLine("The file wordleyFiles\data_ADJ.txt has been created.")
        End Using
        ' Signals Wordley that all four files are written; this is the last statement, after every
        ' file has been closed.
        CType(state, AutoResetEvent).Set()
    End Sub

    ''' <summary>
    ''' Same blocking hand-off as Wordley, here for CreateWordnetFiles.
    ''' </summary>
    Private Sub HTML()
        Console.WriteLine("Starting the build on the HTML files...")
        Dim are As New AutoResetEvent(False)
        ThreadPool.QueueUserWorkItem(AddressOf CreateWordnetFiles, are)
        are.WaitOne()
        Console.WriteLine("The HTML files have been created.")
    End Sub

    ''' <summary>
    ''' Writes one XML page per distinct lowercased headword under WordnetFiles and an index that
    ''' maps each headword to its page number; entries whose headwords repeat are merged into the
    ''' first page.
    ''' </summary>
    Public Sub CreateWordnetFiles(ByVal state As Object)

        ' Maps each lowercased headword to its page number and doubles as the duplicate check,
        ' since Add throws on a key already seen.
        Dim pageNumbers As IDictionary(Of String, String) = New Dictionary(Of String, String)
        Dim i As Integer = 1
        Dim index As XElement = <dicty></dicty>
        ' The whole build is skipped when WNdicty.xml exists; the index must be deleted for the
        ' pages to be regenerated.
        If Not My.Computer.FileSystem.FileExists(whereiam & "WordnetFiles\WNdicty.xml") Then
            Dim rightfullyXml As XElement = XElement.Load(whereiam & "\rightfully.xml")
            Dim pageNumber As String = "000000"
            While rightfullyXml.Descendants("entry").Count <> 0
                Dim entry = rightfullyXml.Descendants("entry").First
                Dim entryText As String = entry.Descendants("hw").Value.ToLower
                ' Zero-pads i to six digits: i = 42 has two digits, so the number is 0000 joined
                ' to 42, giving 000042; a six-digit i is used as it is, and with seven or more
                ' digits no case matches and the previous number stays.
                Select Case i.ToString.Length
                    Case 1
                        pageNumber = "00000" & i
                    Case 2
                        pageNumber = "0000" & i
                    Case 3
                        pageNumber = "000" & i
                    Case 4
                        pageNumber = "00" & i
                    Case 5
                        pageNumber = "0" & i
                    Case 6
                        pageNumber = i
                End Select
                Try
                    ' Add throws before anything is written when the lowercased headword was seen
                    ' before, so Catch handles the duplicate and i is not advanced; page numbers
                    ' stay consecutive.
                    pageNumbers.Add(entryText, pageNumber)
                    Dim headword As String = entry.Elements("hw").Value
                    ' The stylesheet reference ../wn.xsl is relative to the numbered subfolder, so
                    ' it resolves to the wn.xsl that buildDirectories saves in WordnetFiles.
                    Dim page As XDocument = <?xml version="1.0" encoding="utf-8"?>
                                            <?xml-stylesheet type="text/xsl" href="../wn.xsl"?>
                                            <word>
                                                <meta>
                                                    <title><%= headword %></title>
                                                </meta>
                                                <body>
                                                    <%= entry %>
                                                </body>
                                            </word>
                    ' The subfolder is the first three digits of the page number: 000042 is saved
                    ' as WordnetFiles\000\000042.xml, and the folders 000 to 147 from
                    ' buildDirectories hold pages up to 147999.
                    page.Save(whereiam & "WordnetFiles\" & pageNumber.Substring(0, 3) & "\" & pageNumber & ".xml")
                    ' Each index item pairs the lowercased headword in k with its page number in
                    ' v.
                    Dim p = <p>
                                <k><%= entryText %></k>
                                <v><%= pageNumber %></v>
                            </p>
                    index.Add(p)
                    i += 1
                    If entry.Descendants("hw").Value.Contains("wrongfully") Then
                        Console.WriteLine(page.ToString & vbCrLf)
                    End If
                    If entry.Descendants("hw").Value.Contains("transmogrify") Then
                        Console.WriteLine(page.ToString & vbCrLf)
                    End If
                    If entry.Descendants("hw").Value.Contains("metamorphose") Then
                        Console.WriteLine(page.ToString & vbCrLf)
                    End If
                    If entry.Descendants("hw").Value.Contains("transfigure") Then
                        Console.WriteLine(page.ToString & vbCrLf)
                    End If
                    If entry.Descendants("hw").Value.Contains("dorsal") Then
                        Console.WriteLine(page.ToString & vbCrLf)
                    End If
                Catch ex As Exception
                    ' Merges a repeated headword into the page written first, so all senses of a
                    ' word, in any letter case, share one page.
                    Dim earlierNumber As String = ""
                    If pageNumbers.TryGetValue(entryText, earlierNumber) Then
                        ' Reloads the earlier page and gathers its entries together with the
                        ' current one into a new body, earlier entries first.
                        Dim earlierPage As XElement = XElement.Load(whereiam & "WordnetFiles\" & earlierNumber.Substring(0, 3) & "\" & earlierNumber & ".xml")
                        Dim mergedBody As XElement = <body></body>
                        mergedBody.Add(earlierPage.Descendants("entry"))
                        mergedBody.Add(entry)
                        ' The bare body is written to the earlier page's path first and then
                        ' replaced by the full page saved below.
                        mergedBody.Save(whereiam & "WordnetFiles\" & earlierNumber.Substring(0, 3) & "\" & earlierNumber & ".xml")
                        Dim headword As String = entry.Elements("hw").Value
                        ' The title takes the current entry's headword, which can differ in letter
                        ' case from the headword that created the page.
                        Dim page As XDocument = <?xml version="1.0" encoding="utf-8"?>
                                                <?xml-stylesheet type="text/xsl" href="../wn.xsl"?>
                                                <word>
                                                    <meta>
                                                        <title><%= headword %></title>
                                                    </meta>
                                                    <%= mergedBody %>
                                                </word>
                        page.Save(whereiam & "WordnetFiles\" & earlierNumber.Substring(0, 3) & "\" & earlierNumber & ".xml")
                    End If
                End Try
                ' Removes the entry from the in-memory document in both branches so the loop
                ' advances.
                entry.Remove()
            End While

            ' The index is saved only after every entry has been consumed.
            index.Save(whereiam & "WordnetFiles\WNdicty.xml")
        End If
        ' Signals HTML that the work is finished; this is reached whether or not the build was
        ' skipped.
        CType(state, AutoResetEvent).Set()
    End Sub

    ''' <summary>
    ''' Called by both wrongfully and Rightfully; the folder steps are skipped when their folders
    ''' exist, but the stylesheet is rewritten on every call.
    ''' </summary>
    Private Sub buildDirectories()
        Console.WriteLine("Building the directory structure")
        ' A missing merged folder only prints instructions and waits for Enter; the folder is not
        ' created, so the reading that follows still needs it in place.
        If Not My.Computer.FileSystem.DirectoryExists(whereiam & "merged") Then
            If My.Computer.FileSystem.FileExists(whereiam & "WordNet-3.0-glosstag.zip") Then
                Console.WriteLine("Please unzip the file ""WordNet-3.0-glosstag.zip"" and put the folder ""merged"" in the current directory. ")
                Console.ReadLine()
            Else
                Console.WriteLine("Please download the file ""WordNet-3.0-glosstag.zip"" from the WordNet site ")
                Console.WriteLine("(http://wordnetcode.princeton.edu/glosstag-files/WordNet-3.0-glosstag.zip) ")
                Console.WriteLine("and place the extracted file ""merged"" in the current directory.")
                Console.ReadLine()
            End If
        End If

        ' The numbered subfolders are created only together with WordnetFiles itself; an existing
        ' WordnetFiles is left as it is even if subfolders are missing.
        If Not My.Computer.FileSystem.DirectoryExists(whereiam & "WordnetFiles") Then
            My.Computer.FileSystem.CreateDirectory(whereiam & "WordnetFiles")
            Dim folder As String = ""
            ' Pads h to three digits to match the page prefixes: 7 gives 007, 42 gives 042 and 147
            ' stays 147, for 148 folders in total.
            For h = 0 To 147
                If h.ToString.Length = 1 Then folder = "00" & h
                If h.ToString.Length = 2 Then folder = "0" & h
                If h.ToString.Length = 3 Then folder = h
                My.Computer.FileSystem.CreateDirectory(whereiam & "WordnetFiles\" & folder)
            Next
        End If

        If Not My.Computer.FileSystem.DirectoryExists(whereiam & "wordleyFiles") Then
            My.Computer.FileSystem.CreateDirectory(whereiam & "wordleyFiles")
        End If

        ' The root template puts the title on the browser tab, shows the document's first hw as a
        ' heading and applies templates to every entry; further templates render def, hw, q
        ' examples, term synonyms and the pos codes a, r, n and v as part-of-speech labels.
        Dim stylesheet As New XDocument(
            New XDeclaration("1.0", "utf-8", Nothing),
            <xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
                <xsl:output method="html" indent="yes"/>
                <xsl:template match="/">
                    <html>
                        <head>
                            <title>
                                <!--this puts the headword on the browser tab-->
                                <xsl:value-of select="//title"/>
                            </title>
                        </head>
                        <body>
                            <h2><span title="headword" style="color:green"><xsl:value-of select="//hw"/></span></h2>
                            <div style="margin-left: .75in; margin-right: .75in; font-family: Century Schoolbook; font-size:14.0pt;">
                                <xsl:apply-templates select="//entry"></xsl:apply-templates>
                                <br/>
                                <br/>
                                <br/>
                                <br/>
                                <br/>
                                <span style="color:111199; font-size:10pt; text-align:center">
            This dictionary created from the <a title="WordNet" href="http://wordnet.princeton.edu/wordnet/">Princeton WordNet Gloss Corpus.</a><br/>
                                    <i></i>
                                </span>
                            </div>
                        </body>
                    </html>
                </xsl:template>
                <xsl:template match="//def">
                    <span>
                        <xsl:apply-templates/>
                    </span>
                    <br/>
                </xsl:template>
                <xsl:template match="//hw">
                    <br/>
                    <span title="entry" style="color:green;font-size:16.0pt">
                        <xsl:value-of select="."/>: 
    </span>
                </xsl:template>
                <xsl:template match="//q">
                    <p title="example sentence" style="color:gray;font-size:12pt;text-align:center">
                        <i><span style="font-size:12pt"><xsl:apply-templates/></span></i>
                    </p>
                    <br/>
                </xsl:template>
                <xsl:template match="//term">
                    <br/>
                    <span title="synonym" style="color:0088ff; font-size:16.0pt">
                        <xsl:copy-of select="."/>
                    </span>
                    <br/>
                </xsl:template>
                <xsl:template match="//pos">
                    <span title="part of speech" style="color:333333; font-size:12.0pt">
                        <i>
                            <xsl:if test=".='a'">
      [Adjective]
      <br/>
                            </xsl:if>
                            <xsl:if test=".='r'">
      [Adverb]
      <br/>
                            </xsl:if>
                            <xsl:if test=".='n'">
      [Noun]
      <br/>
                            </xsl:if>
                            <xsl:if test=".='v'">
      [Verb]<br/>
                            </xsl:if>
                        </i>
                    </span>
                </xsl:template>
            </xsl:stylesheet>
        )
        ' Saved into WordnetFiles, which exists by now because the step above creates it when
        ' absent; any earlier wn.xsl is replaced.
        stylesheet.Save(whereiam & "WordnetFiles\wn.xsl")

        Console.WriteLine("Done with building the directory structure")
    End Sub
End Module
