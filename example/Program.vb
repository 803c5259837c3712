' Prints a CSV file as XML: dotnet run --project example -- PATH.csv [--headers]
Module Program
    Sub Main(args As String())
        Using reader As New XmlCsvReader(args(0), args.Contains("--headers")),
              writer = XmlWriter.Create(Console.Out, New XmlWriterSettings With {.Indent = True})
            writer.WriteNode(reader, True)
        End Using
    End Sub
End Module
