' Wraps one virtual PDF printer. InitSaverObj creates the control factory and a printer, applies
' fixed save and compression options, and returns the printer name. The save path and when-exists
' mode are set through properties beforehand but are applied only when a document is spooled. When
' the printer reports the file saved, frmfilesaved is raised so the owner can release the printer
' and factory.
Imports System.IO
Imports PXCComLib5
Public Class frmprinter
    Public PDFPFactory As CPXCControlEx
    Public Event frmfilesaved()
    Public Event frmclose()
    Public WithEvents PDFPrinter As CPXCPrinter

    Private _typesave As String
    Private _pathfilesave As String


    Private _pwd As String
    Private _lg As String

    Dim pname As String
    ''' <summary>
    ''' loaddriver must follow the Printer call, because it configures that printer. On an exception
    ''' a message box is shown and Nothing is returned.
    ''' </summary>
    Public Function InitSaverObj() As String
        Try
            PDFPFactory = New CPXCControlExClass

            PDFPrinter = PDFPFactory.Printer("", _
                "PDF-XChange Printer 2012", _
                "<REGISTRATION_KEY>", _
                "<DEVELOPER_CODE>")
            pname = PDFPrinter.Name
            loaddriver()
            writetrace(Now.ToString, "PDFPrinter.OnDocSpooled : " & PathFileSave & " - " & TypeSave)
            Return pname
        Catch ex As Exception
            MsgBox(ex.Message & " " & ex.StackTrace)
        End Try

    End Function
    Public Property TypeSave() As String
        Get
            Return _typesave
        End Get
        Set(ByVal Value As String)
            _typesave = Value
        End Set
    End Property
    Public Property PathFileSave() As String
        Get

            Return _pathfilesave
        End Get
        Set(ByVal Value As String)

            _pathfilesave = Value
        End Set
    End Property

    Public Property Lg() As String
        Get

            Return _lg
        End Get
        Set(ByVal Value As String)

            _lg = Value
        End Set
    End Property
    Public Property Pwd() As String
        Get

            Return _pwd
        End Get
        Set(ByVal Value As String)

            _pwd = Value
        End Set
    End Property
    Public Sub loaddriver()

        ' The reset comes first so that the options below start from defaults rather than from
        ' settings left on this printer.
        PDFPrinter.ResetDefaults()

        With PDFPrinter
            ' Saving happens without a dialog, so output goes to the Save.File path that
            ' OnDocSpooled sets.
            .[Option]("Save.SaveType") = "Save"
            .[Option]("Save.ShowSaveDialog") = "No"
            .[Option]("Compression.Graphics") = "Yes"  ' Compress Graphics
            .[Option]("Compression.Text") = "Yes"      ' Compress Text
            .[Option]("Compression.ASCII") = "No"      ' Ascii85 Encoding
            .[Option]("Compression.Color.Enabled") = "Yes"
            .[Option]("Compression.Color.Method") = "Auto"

            .[Option]("Compression.Indexed.Enabled") = "Yes"
            .[Option]("Compression.Indexed.Method") = "Auto"
            .[Option]("Compression.Mono.Enabled") = "Yes"
            .[Option]("Compression.Mono.Method") = "Auto"


            .[Option]("Fonts.EmbedAll") = 0
            .[Option]("Save.RunApp") = False
            .[Option]("Saver.ShowProgress") = "Yes"

        End With
    End Sub
    ''' <summary>
    ''' The target is chosen per job at spool time. With no path, the printer is only told to warn
    ''' when a file exists. Otherwise the file goes to PathFileSave, and TypeSave decides how an
    ''' existing file is handled. As set by createpdf, that path carries no .pdf extension.
    ''' </summary>
    Private Sub PDFPrinter_OnDocSpooled(ByVal JobID As Integer, ByVal lpszDocName As String, ByVal lpszAppName As String) Handles PDFPrinter.OnDocSpooled

        writetrace(Now.ToString, "PDFPrinter.OnDocSpooled : " & PathFileSave & " - " & TypeSave)

        If String.IsNullOrEmpty(PathFileSave) Then
            PDFPrinter.[Option]("Save.WhenExists") = "ShowWarning"
        Else
            PDFPrinter.[Option]("Save.File") = PathFileSave
            PDFPrinter.[Option]("Save.WhenExists") = TypeSave 'Overwrite, RenameOldFile, RenameNewFile, ShowWarning
        End If
    End Sub

    ''' <summary>
    ''' Raising frmfilesaved lets Connect remove the printer. The event passes on neither the job ID
    ''' nor the file name.
    ''' </summary>
    Private Sub PDFPrinter_OnFileSaved(ByVal JobID As Integer, ByVal lpszFileName As String) Handles PDFPrinter.OnFileSaved
        RaiseEvent frmfilesaved()

    End Sub
    ''' <summary>
    ''' This is the same writer as in Connect. Each entry opens with asterisks followed directly by
    ''' "Message :", then puts the time and the context on their own lines. It ends with asterisks
    ''' and no trailing line break, so consecutive entries run together on one line.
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
