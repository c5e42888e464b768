' Sets up a virtual PDF printer for one save job and returns that printer's name to the COM
' caller. createpdf builds an frmprinter, picks a free output path, passes in the save settings
' and returns the name from InitSaverObj. When frmprinter raises frmfilesaved, the handler tears
' the printer down. The frmprt and prtname fields carry this state between the two calls, so a
' second createpdf before the first save replaces them.
Imports System.IO
Imports PXCComLib5

<Runtime.InteropServices.ProgId("GeneratePdf5.Connect")> _
<Runtime.InteropServices.Guid("2FB0E943-230E-448F-8D72-0E9A7B22965F")> _
Public Class Connect
    ''' <summary>
    ''' Declared WithEvents so that frmprt_frmfilesaved runs once the file is saved.
    ''' </summary>
    Public WithEvents frmprt As frmprinter
    Public prtname As String
    ''' <summary>
    ''' Append is passed through as the printer's when-exists mode. On an exception the error is
    ''' shown in a message box and Nothing is returned.
    ''' </summary>
    Public Function createpdf(ByVal filesave As String, _
                              ByVal Append As String, _
                              Optional ByVal pwd As String = "", _
                              Optional ByVal plg As String = "EN") As String
        Try
            frmprt = New frmprinter()
            frmprt.TypeSave = Append
            Dim newfilename As String = IsExistFile(filesave)
            frmprt.PathFileSave = newfilename
            frmprt.Pwd = pwd
            frmprt.Lg = plg
            prtname = frmprt.InitSaverObj()
            writetrace(Now.ToString, "createpdf")
            Return prtname
        Catch ex As Exception
            MsgBox(ex.Message & " " & ex.StackTrace)
        End Try
    End Function

    Private Sub frmprt_frmfilesaved() Handles frmprt.frmfilesaved
        writetrace(Now.ToString, "Connect::frmprt_frmfilesaved()")
        frmprt.PDFPrinter = Nothing
        ' This runs before PDFPFactory is cleared, because the removal is called through the
        ' factory. prtname names the printer that createpdf created.
        frmprt.PDFPFactory.RemoveOrphanPrinters("", prtname)
        frmprt.PDFPFactory = Nothing
        frmprt = Nothing
    End Sub
    ''' <summary>
    ''' Adds a three-digit counter until no matching .pdf exists, and returns the path without the
    ''' extension. For example, if report.pdf exists then report_001 is tried, then report_002.
    ''' </summary>
    Private Function IsExistFile(ByVal FullPath As String) As String
        Dim i As Integer = 0
        Dim NewFullPath As String = FullPath
        While File.Exists(NewFullPath & ".pdf")
            i = i + 1
            NewFullPath = String.Format("{0}_{1}", FullPath, i.ToString("000"))
        End While
        Return NewFullPath
    End Function

    ''' <summary>
    ''' Appends one entry to a shared trace file. Any failure, such as a missing folder, is
    ''' swallowed.
    ''' </summary>
    Sub writetrace(ByVal msg As String, Optional ByVal infosuplem As String = "")
        Try
            Dim objfsw As FileStream
            Dim pathdebug = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Brightfield Soft\Miridor\PdfPrintDebugTrace.log"
            If File.Exists(pathdebug) Then
                objfsw = File.Open(pathdebug, FileMode.Append)
            Else
                objfsw = File.Create(pathdebug)
            End If

            Dim msgtrace As String = ""

            msgtrace = "*************************"
            msgtrace = msgtrace & "Message : " & vbCrLf & msg & vbCrLf & infosuplem

            If Len(infosuplem) > 0 Then
                msgtrace += vbCrLf
            End If

            msgtrace += "*************************"

            Dim encodedwithBOM = New System.Text.UTF8Encoding(True)
            ' convert string to Byte array
            Dim encodedText As Byte() = encodedwithBOM.GetBytes(msgtrace)
            objfsw.Write(encodedText, 0, encodedText.Length)
            objfsw.Close()
        Catch ex As Exception

        End Try
    End Sub
End Class
