''' <summary>
''' Tests exercise XmlCsvReader, which presents a CSV file as an XmlReader: a csv root at depth 0
''' holds one row element per line at depth 1, and each field is an attribute of its row. Each test
''' writes its text to a temporary file through Open. It then drives the reader by hand, or drains
''' it with Nodes into a compact trace. The last tests pass the reader to XmlDocument and
''' XPathDocument, which consume it as ordinary XML.
''' </summary>
Public Class XmlCsvReaderTests

    Private Const People As String = "name,age" & vbLf & "ann,30" & vbLf & "bob,41" & vbLf

    Private Shared Function Open(text As String, Optional hasHeaders As Boolean = False) As XmlCsvReader
        Dim path = System.IO.Path.GetTempFileName()
        File.WriteAllText(path, text)
        Return New XmlCsvReader(path, hasHeaders)
    End Function

    Private Shared Function Nodes(reader As XmlReader) As String
        Dim seen As New List(Of String)
        While reader.Read()
            ' Each node becomes name@depth, with a leading slash for end elements, so "row@1
            ' /row@1" is one row. Read never visits attributes.
            seen.Add($"{If(reader.NodeType = XmlNodeType.EndElement, "/", "")}{reader.Name}@{reader.Depth}")
        End While
        Return String.Join(" ", seen)
    End Function

    <Fact>
    Public Sub StreamsRowsWithoutHeader()
        Dim r = Open("a,b" & vbLf & "c,d" & vbLf)
        ' After the trace is drained, further Read calls return False and EOF stays True.
        Assert.Equal("csv@0 row@1 /row@1 row@1 /row@1 /csv@0", Nodes(r))
        Assert.False(r.Read())
        Assert.True(r.EOF)

        r = Open("a,b" & vbLf & vbLf)
        r.CsvRowName = "line"
        r.CsvColumnPrefix = "f"
        r.Read() : r.Read()
        Assert.Equal("line", r.Name)
        Assert.Equal("b", r("f1"))
        ' The first Read reaches the first row's end and the second reaches the next row. That row
        ' comes from the empty line and holds one empty field, f0.
        r.Read() : r.Read()
        Assert.Equal(1, r.AttributeCount)
        Assert.Equal("", r("f0"))

        ' A missing file fails in the constructor, before any Read.
        Assert.Throws(Of FileNotFoundException)(Function() New XmlCsvReader(Path.Combine(Path.GetTempPath(), "no-such-file.csv")))
    End Sub

    <Fact>
    Public Sub StreamsRowsWithHeader()
        Dim r = Open("name,age" & vbLf & "ann,30" & vbLf, True)
        r.Read() : r.Read()
        Assert.Equal("ann", r("name"))
        Assert.Equal("30", r("age"))
        r.Read()
        ' The header line yields no row, so after the single data row only the closing csv
        ' remains.
        Assert.Equal("/csv@0", Nodes(r))

        r = Open("a,a" & vbLf & "1,2,3" & vbLf, True)
        r.Read() : r.Read()
        Assert.Equal(2, r.AttributeCount)
        ' The duplicate header name "a" gathers both fields as "1,2". The unnamed third field
        ' falls back to col2, the default prefix plus its zero-based index.
        Assert.Equal("1,2", r("a"))
        Assert.Equal("3", r("col2"))
    End Sub

    <Fact>
    Public Sub GivesCurrentRowAsXmlText()
        Dim r = Open("a,b""&<" & vbLf)
        r.Read() : r.Read()
        ' Field text is escaped as XML: the quote, the ampersand and the less-than sign become
        ' entities.
        Assert.Equal("<row col0=""a"" col1=""b&quot;&amp;&lt;"" />", r.ReadOuterXml())
        Assert.Equal("", r.ReadInnerXml())
    End Sub

    <Fact>
    Public Sub CloseEndsReading()
        Dim r = Open("a,b" & vbLf)
        r.Read()
        r.Close()
        Assert.Equal(ReadState.Closed, r.ReadState)
        Assert.Equal(-1, r.Depth)
        Assert.False(r.Read())
    End Sub

    <Fact>
    Public Sub LooksUpFieldsWithoutMoving()
        Dim r = Open(People, True)
        r.Read() : r.Read()
        Assert.Equal(2, r.AttributeCount)
        Assert.Equal("ann", r(0))
        Assert.Equal("30", r("age"))
        Assert.Equal("ann", r.GetAttribute(0))
        Assert.Equal("30", r.GetAttribute("age"))
        Assert.Null(r.GetAttribute("city"))
        Assert.Null(r("city"))
        Assert.Equal(XmlNodeType.Element, r.NodeType)
        Assert.Equal("row", r.Name)
    End Sub

    <Fact>
    Public Sub WalksFieldsAsAttributes()
        Dim r = Open("name,age" & vbLf & "ann,30" & vbLf, True)
        r.Read() : r.Read()
        Assert.True(r.MoveToFirstAttribute())
        Assert.Equal("name=ann", r.Name & "=" & r.Value)
        Assert.True(r.MoveToNextAttribute())
        Assert.Equal("age=30", r.Name & "=" & r.Value)
        ' Stepping past the last attribute returns False and leaves the reader on "age".
        Assert.False(r.MoveToNextAttribute())
        Assert.Equal("age", r.Name)
        r.MoveToAttribute(0)
        Assert.Equal("name", r.Name)
        Assert.True(r.MoveToAttribute("age"))
        Assert.False(r.MoveToAttribute("city"))
        Assert.True(r.ReadAttributeValue())
        Assert.Equal(XmlNodeType.Text, r.NodeType)
        Assert.Equal("30", r.Value)
        Assert.True(r.MoveToElement())
        Assert.Equal("Element row@1 ", $"{r.NodeType} {r.Name}@{r.Depth} {r.Value}")
        ' The reader is already on the element, so this returns False and Nodes resumes from the
        ' row.
        Assert.False(r.MoveToElement())
        Assert.Equal("row", r.Name)
        Assert.Equal("/row@1 /csv@0", Nodes(r))
    End Sub

    <Fact>
    Public Sub LoadsIntoXmlDocument()
        Dim doc As New XmlDocument()
        doc.Load(Open(People, True))
        ' Rows come out with explicit end tags, because the reader reports an EndElement for each
        ' row.
        Assert.Equal("<csv><row name=""ann"" age=""30""></row><row name=""bob"" age=""41""></row></csv>", doc.OuterXml)
    End Sub

    <Fact>
    Public Sub QueriesXPathDocument()
        Dim doc As New XPathDocument(Open(People, True))
        ' The XPath comparison treats @age as a number: 30 fails and 41 passes, which selects bob.
        Assert.Equal("bob", CStr(doc.CreateNavigator().Evaluate("string(/csv/row[@age > 35]/@name)")))
    End Sub

End Class
