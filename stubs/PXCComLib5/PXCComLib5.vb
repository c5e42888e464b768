' Stand-in for PXCComLib5, the COM library of the PDF-XChange Printer 2012 driver, which is a
' device and a renderer and is not rebuilt here. It keeps its printers in this process only,
' knows no registration key and checks none, and saves a plain one-page PDF of text lines
' marked as made by an unregistered printer. Only the members that the library calls, plus
' Spooler.PrintLines, which a calling program uses in place of printing to the printer's name.

Public Interface CPXCControlEx
    Function Printer(ByVal server As String, ByVal printerName As String, ByVal regKey As String, ByVal devCode As String) As CPXCPrinter
    Sub RemoveOrphanPrinters(ByVal server As String, ByVal printerName As String)
End Interface

Public Class CPXCControlExClass
    Implements CPXCControlEx

    ' Adds a new printer under a name that no other printer of this process has.
    Public Function Printer(ByVal server As String, ByVal printerName As String, ByVal regKey As String, ByVal devCode As String) As CPXCPrinter Implements CPXCControlEx.Printer
        Spooler.Added += 1
        Dim prt As New CPXCPrinter(printerName & " #" & Spooler.Added)
        Spooler.Printers.Add(prt.Name, prt)
        Return prt
    End Function

    Public Sub RemoveOrphanPrinters(ByVal server As String, ByVal printerName As String) Implements CPXCControlEx.RemoveOrphanPrinters
        Spooler.Printers.Remove(printerName)
    End Sub
End Class

Public Class CPXCPrinter
    Private ReadOnly options As New Dictionary(Of String, Object)
    Public ReadOnly Property Name As String
    Public Event OnDocSpooled(ByVal JobID As Integer, ByVal lpszDocName As String, ByVal lpszAppName As String)
    Public Event OnFileSaved(ByVal JobID As Integer, ByVal lpszFileName As String)

    Friend Sub New(ByVal printerName As String)
        Name = printerName
    End Sub

    Public Sub ResetDefaults()
        options.Clear()
    End Sub

    Public Property [Option](ByVal optionName As String) As Object
        Get
            Dim value As Object = Nothing
            options.TryGetValue(optionName, value)
            Return value
        End Get
        Set(ByVal value As Object)
            options(optionName) = value
        End Set
    End Property

    Friend Function Spool(ByVal JobID As Integer, ByVal docName As String, ByVal lines As String()) As String
        RaiseEvent OnDocSpooled(JobID, docName, AppDomain.CurrentDomain.FriendlyName)
        Dim target As String = If(String.IsNullOrEmpty([Option]("Save.File")), Path.Combine(Directory.GetCurrentDirectory(), docName), [Option]("Save.File")) & ".pdf"
        If File.Exists(target) Then
            Select Case [Option]("Save.WhenExists")
                Case "Overwrite"
                Case "RenameNewFile"
                    target = NextFreeName(target)
                Case "RenameOldFile"
                    File.Move(target, NextFreeName(target))
                Case Else ' ShowWarning: the real driver asks in a dialog; here nothing is saved
                    Throw New IOException(target & " exists already; nothing was saved.")
            End Select
        End If
        WritePdf(target, lines)
        RaiseEvent OnFileSaved(JobID, target)
        Return target
    End Function

    Private Shared Function NextFreeName(ByVal target As String) As String
        Dim i As Integer = 0
        Dim name As String
        Do
            i += 1
            name = target.Substring(0, target.Length - 4) & "_" & i.ToString("000") & ".pdf"
        Loop While File.Exists(name)
        Return name
    End Function

    Private Shared Sub WritePdf(ByVal target As String, ByVal lines As String())
        Dim content As New Text.StringBuilder("BT /F1 12 Tf 72 780 Td 14 TL")
        For Each line As String In lines
            content.Append(" (" & line.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)") & ") '")
        Next
        content.Append(" ET")
        Dim objects As String() = {
            "<< /Type /Catalog /Pages 2 0 R >>",
            "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
            "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 612 792] /Resources << /Font << /F1 4 0 R >> >> /Contents 5 0 R >>",
            "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>",
            "<< /Length " & content.Length & " >>" & vbLf & "stream" & vbLf & content.ToString() & vbLf & "endstream",
            "<< /Producer (PXCComLib5 stand-in, unregistered printer) >>"}
        Dim pdf As New Text.StringBuilder("%PDF-1.4" & vbLf)
        Dim offsets As New List(Of Integer)
        For i As Integer = 0 To objects.Length - 1
            offsets.Add(pdf.Length)
            pdf.Append(i + 1 & " 0 obj" & vbLf & objects(i) & vbLf & "endobj" & vbLf)
        Next
        Dim xref As Integer = pdf.Length
        pdf.Append("xref" & vbLf & "0 " & objects.Length + 1 & vbLf & "0000000000 65535 f " & vbLf)
        For Each offset As Integer In offsets
            pdf.Append(offset.ToString("0000000000") & " 00000 n " & vbLf)
        Next
        pdf.Append("trailer << /Size " & objects.Length + 1 & " /Root 1 0 R /Info 6 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF")
        File.WriteAllText(target, pdf.ToString(), Text.Encoding.GetEncoding(28591))
    End Sub
End Class

Public Module Spooler
    Friend ReadOnly Printers As New Dictionary(Of String, CPXCPrinter)
    Friend Added As Integer
    Private jobs As Integer

    ' Prints the lines as a document named docName to the printer and returns the saved file's path.
    Public Function PrintLines(ByVal printerName As String, ByVal docName As String, ParamArray lines As String()) As String
        If Not Printers.ContainsKey(printerName) Then Throw New ArgumentException("No printer named " & printerName)
        jobs += 1
        Return Printers(printerName).Spool(jobs, docName, lines)
    End Function
End Module
