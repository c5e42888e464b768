' A caller's part: Example.exe <file without .pdf> <Append> <line>...
Module Example
    Sub Main(ByVal args As String())
        Dim pdf As Object = CreateObject("GeneratePdf5.Connect")
        Dim printerName As String = pdf.createpdf(args(0), args(1))
        Console.WriteLine("Printer: " & printerName)
        Try
            ' PrintLines raises IOException when the target file exists and the printer's rule for
            ' that case falls to its last branch; the message is reported with exit code 1.
            Console.WriteLine("Saved: " & PXCComLib5.Spooler.PrintLines(printerName, "Example", args.Skip(2).ToArray()))
        Catch ex As IO.IOException
            Console.Error.WriteLine(ex.Message)
            Environment.ExitCode = 1
        End Try
    End Sub
End Module
