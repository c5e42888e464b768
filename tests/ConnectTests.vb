Imports PXCComLib5

' One class, so that the tests, which share the trace log and the current folder, run one at a time.
Public Class ConnectTests
    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own fresh temporary folder
    ''' and its files cannot meet another test's files.
    ''' </summary>
    Private ReadOnly folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName

    <Fact>
    Public Sub CreatepdfSavesThePrintedLinesThenRemovesThePrinter()
        Dim printerName As String = CreateObject("GeneratePdf5.Connect").createpdf(Path.Combine(folder, "doc"), "Overwrite")
        Assert.Equal(Path.Combine(folder, "doc.pdf"), Spooler.PrintLines(printerName, "doc", "first line", "second line"))
        ' The pdftotext tool reads the saved file and, given "-" as its output, writes the text to
        ' standard output.
        Dim pdftotext = Process.Start(New ProcessStartInfo("pdftotext", """" & Path.Combine(folder, "doc.pdf") & """ -") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' Trim removes the whitespace that pdftotext writes after the text, so only the two
        ' printed lines are compared.
        Assert.Equal("first line" & vbLf & "second line", pdftotext.StandardOutput.ReadToEnd().Trim())
        ' PrintLines raises ArgumentException only when no printer has that name, so this proves
        ' the printer was gone after its one job.
        Assert.Throws(Of ArgumentException)(Function() Spooler.PrintLines(printerName, "doc", "again"))
    End Sub

    <Fact>
    Public Sub CreatepdfNumbersTheFileAfterTheExistingOnes()
        File.WriteAllText(Path.Combine(folder, "rep.pdf"), "")
        File.WriteAllText(Path.Combine(folder, "rep_001.pdf"), "")
        ' Spool keeps its target under Overwrite, so rep_002.pdf must already be the printer's
        ' path when createpdf makes the printer, one number past the existing files.
        Dim printerName As String = CreateObject("GeneratePdf5.Connect").createpdf(Path.Combine(folder, "rep"), "Overwrite")
        Assert.Equal(Path.Combine(folder, "rep_002.pdf"), Spooler.PrintLines(printerName, "rep", "line"))
    End Sub

    <Theory>
    <InlineData("Overwrite", "new.pdf")>
    <InlineData("RenameNewFile", "new_001.pdf")>
    Public Sub AppendIsThePrintersRuleForAnExistingFile(ByVal append As String, ByVal savedAs As String)
        Dim printerName As String = CreateObject("GeneratePdf5.Connect").createpdf(Path.Combine(folder, "new"), append)
        ' The old file is written only after createpdf has run, so the printer's own rule for an
        ' existing file decides the outcome, not the numbering at creation.
        File.WriteAllText(Path.Combine(folder, "new.pdf"), "old")
        Assert.Equal(Path.Combine(folder, savedAs), Spooler.PrintLines(printerName, "new", "line"))
        ' The old content survives exactly when the new file was renamed.
        Assert.Equal(append = "RenameNewFile", File.ReadAllText(Path.Combine(folder, "new.pdf")) = "old")
    End Sub

    <Fact>
    Public Sub AnEmptyPathSavesUnderTheDocumentNameAndNeverOverAnExistingFile()
        ' With an empty path, Spool saves to the current folder joined with the document name, so
        ' the test makes its folder current.
        Directory.SetCurrentDirectory(folder)
        Dim printerName As String = CreateObject("GeneratePdf5.Connect").createpdf("", "Overwrite")
        Assert.Equal(Path.Combine(folder, "report.pdf"), Spooler.PrintLines(printerName, "report", "line"))
        File.WriteAllText(Path.Combine(folder, "report.pdf"), "old")
        printerName = CreateObject("GeneratePdf5.Connect").createpdf("", "Overwrite")
        ' The test expects createpdf, seeing report.pdf, to give the printer a rule that leads
        ' Spool to its last branch and raise IOException.
        Assert.Throws(Of IOException)(Function() Spooler.PrintLines(printerName, "report", "line"))
        Assert.Equal("old", File.ReadAllText(Path.Combine(folder, "report.pdf")))
        ' The printer stays: printing to it again meets the same file, not a missing printer.
        Assert.Throws(Of IOException)(Function() Spooler.PrintLines(printerName, "report", "line"))
    End Sub

    <Fact>
    Public Sub WritetraceAppendsToTheLogWhereItsFolderExists()
        Dim vendorFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Brightfield Soft")
        Dim log As String = Path.Combine(vendorFolder, "Miridor", "PdfPrintDebugTrace.log")
        ' The test remembers whether it made the folder, so that it can remove only a folder it
        ' made itself.
        Dim made As Boolean = Not Directory.Exists(vendorFolder)
        Directory.CreateDirectory(Path.GetDirectoryName(log))
        Dim before As String = If(File.Exists(log), File.ReadAllText(log), "")
        Dim connect As Object = CreateObject("GeneratePdf5.Connect")
        connect.writetrace("msg", "extra")
        Dim stars As New String("*"c, 25)
        ' The new entry is appended after the earlier content: 25 stars, "Message : ", the
        ' message, the extra text, then 25 more stars.
        Assert.Equal(before & stars & "Message : " & vbCrLf & "msg" & vbCrLf & "extra" & vbCrLf & stars, File.ReadAllText(log))
        If made Then
            Directory.Delete(vendorFolder, True)
            ' Once the folder is gone, this call must return without throwing; reaching the end of
            ' the test is the check.
            connect.writetrace("no folder")
        End If
    End Sub
End Class
