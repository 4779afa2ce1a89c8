' Converts a stored document version into a PDF by driving Office applications through COM
' interop. The public ConvertToPDF fetches the file into the shared temp folder through
' KHNetworkSecurity and hands its path and extension to the private overload. That overload copies
' the file into msTempFolder when needed, then picks Outlook-then-Word, Word, PowerPoint or Excel
' by extension. Each converting branch writes a PDF beside the working copy and returns that path
' only if the file exists afterwards. GetOrCreateCOMObject lets Word and Outlook reuse a running
' instance, and bKillWord tells the caller when this code has quit Word. msTempFolder must be set
' before any call, or the public entry returns an empty string.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports System.Threading
Class PDFConverter

    ''' <summary>
    ''' Working folder for fetched files, RTF intermediates and PDF outputs. The public entry
    ''' returns empty while it is null or empty, and the private overload compares file paths
    ''' against it case-insensitively as a prefix.
    ''' </summary>
    Public Shared msTempFolder As String

    Private Shared moWord As Microsoft.Office.Interop.Word.Application
    Private Shared moOutlook As Microsoft.Office.Interop.Outlook.Application

    ''' <summary>
    ''' Returns the PDF path on success, the fetched file's own path when conversion yields nothing,
    ''' or an empty string when the temp folder is unset or the file cannot be fetched, found or has
    ''' no extension. bKillWord is only ever set to True here and in the overload, never reset, so
    ''' its value on return also depends on what the caller passed in.
    ''' </summary>
    Public Shared Function ConvertToPDF(ByVal myDispatcher As System.Windows.Threading.Dispatcher, ByVal nTrackReference As Integer, ByVal nVersion As Integer, ByVal bIncludeTrackChanges As Boolean, ByRef bKillWord As Boolean) As String
        If System.String.IsNullOrEmpty(msTempFolder) = True Then
            Return System.String.Empty
        End If
        Dim sTempPath As String = msTempFolder
        'we are going to the database here for quality reasons rather
        'than using a copy of the file in the folder location (e.g. we may be inspecting the file
        'now before checking it in OR after checking it in and out of the database)
        Dim strOriginalFile As String = System.String.Empty
        Try
            ' The returned path, not the id or version, is what every later step works on. Any
            ' exception from the fetch ends the call with an empty result.
            strOriginalFile = KHNetworkSecurity.NetworkSecurity.FileGetForOpen(nTrackReference, nVersion, sTempPath)
        Catch
            Return System.String.Empty
        End Try
        Try
            If KHNetworkSecurity.NetworkSecurity.FileExists(strOriginalFile) = False Then
                Return System.String.Empty
            End If
        Catch
            Return System.String.Empty
        End Try
        Dim strExtension As String = System.String.Empty
        Try
            ' A path without an extension gives an empty string here, which the next check turns
            ' into an empty result. The lowered value is used only for that check; the overload
            ' receives the extension in its original case and uppercases it itself.
            strExtension = IO.Path.GetExtension(strOriginalFile).ToLower
        Catch
            Return System.String.Empty
        End Try
        If (System.String.IsNullOrEmpty(strExtension)) Then
            Return System.String.Empty
        End If
        Dim strNewFile As String = System.String.Empty
        Try
            ' An exception or an empty result from the conversion both fall through to returning
            ' the source path. For example, a ".pdf" file is handed back unchanged by the overload
            ' and returned as is.
            strNewFile = PDFConverter.ConvertToPDF(strOriginalFile, IO.Path.GetExtension(strOriginalFile), bIncludeTrackChanges, bKillWord)
        Catch ex1 As Exception
            strNewFile = System.String.Empty
        End Try
        If System.String.IsNullOrEmpty(strNewFile) = False Then
            Return strNewFile
        Else
            Return strOriginalFile
        End If
    End Function
    ''' <summary>
    ''' Chooses the Office application by extension and writes the PDF to the working path cut at
    ''' its last "." plus ".PDF". For example, C:\Temp\report.docx becomes C:\Temp\report.PDF.
    ''' Returns that path only when the file exists afterwards, an empty string on failure or when
    ''' the application version is below the branch's threshold, and the input path for unhandled
    ''' extensions.
    ''' </summary>
    Private Shared Function ConvertToPDF(ByVal strOriginalFileDoc As String, ByVal strExtension As String, ByVal bIncludeTrackChanges As Boolean, ByRef bKillWord As Boolean) As String
        'if the file is already in the temp directory, don't try to copy it else error 0x80070020 "file already exists"
        Dim strOriginalFileName As String = ""
        Dim bAlreadyExists As Boolean
        ' An empty path skips the copy and goes straight to the extension switch.
        If strOriginalFileDoc <> "" Then
            strOriginalFileName = System.IO.Path.GetFileName(strOriginalFileDoc)
            Try
                bAlreadyExists = False
                ' Case-insensitive prefix test. With msTempFolder "C:\Temp" and a file
                ' "c:\temp\a.doc", both lowered prefixes are "c:\temp", so no copy is made. The
                ' length guard keeps Substring from running past the end of a shorter path.
                If strOriginalFileDoc.Length > msTempFolder.Length Then
                    If strOriginalFileDoc.ToLower.Substring(0, msTempFolder.Length) = msTempFolder.ToLower Then
                        bAlreadyExists = True
                    End If
                End If
                If bAlreadyExists = False Then
                    ' The copy overwrites any existing file of that name, and the path is then
                    ' redirected so that the PDF lands in the temp folder. If the copy throws, the
                    ' exception is swallowed and the original path is used unchanged.
                    KHNetworkSecurity.NetworkSecurity.FileCopy(strOriginalFileDoc, System.IO.Path.Combine(msTempFolder, strOriginalFileName), True)
                    strOriginalFileDoc = System.IO.Path.Combine(msTempFolder, strOriginalFileName)
                End If
            Catch ex As Exception
            End Try
        End If
        Select Case strExtension.ToUpper 'need the extension to identify which application handles which document type
            ' The message is first saved as RTF next to itself, for example mail.msg gives
            ' mail.msg.RTF, and Word then converts that RTF. The PDF name is still cut from the
            ' .msg path, so mail.msg yields mail.PDF.
            Case ".MSG"
                Dim oMsg As Microsoft.Office.Interop.Outlook.MailItem = Nothing
                Dim oWord As Microsoft.Office.Interop.Word.Application = Nothing
                Dim oApp As Microsoft.Office.Interop.Outlook.Application = Nothing
                Dim bWordAlreadyOpen As Boolean
                bWordAlreadyOpen = False
                Try
                    ' If Outlook cannot be obtained, oApp stays Nothing and no RTF is written.
                    ' Word then fails to open the RTF, no PDF appears, and the branch returns
                    ' empty.
                    oApp = DirectCast(GetOrCreateCOMObject("Outlook.Application"), Microsoft.Office.Interop.Outlook.Application)
                Catch

                End Try
                Try
                    If oApp IsNot Nothing Then
                        Try
                            oMsg = CType(oApp.Session.OpenSharedItem(strOriginalFileDoc), Microsoft.Office.Interop.Outlook.MailItem)
                        Catch

                        End Try
                    End If
                    If oMsg IsNot Nothing Then
                        Try
                            ' Closing with olDiscard drops the item without saving changes back
                            ' into Outlook.
                            oMsg.SaveAs(strOriginalFileDoc & ".RTF", Microsoft.Office.Interop.Outlook.OlSaveAsType.olRTF)
                            oMsg.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olDiscard)
                        Catch

                        End Try
                        Try
                            ' FinalReleaseComObject drops every runtime reference to the mail
                            ' item. The Outlook application gets a single ReleaseComObject below
                            ' and is never quit.
                            Marshal.FinalReleaseComObject(oMsg)
                        Catch
                        End Try
                    End If
                    Try
                        oMsg = Nothing
                    Catch ex As Exception

                    End Try
                    Try
                        Marshal.ReleaseComObject(oApp)
                    Catch

                    End Try
                    oApp = Nothing
                    Dim oWord_RTF As Microsoft.Office.Interop.Word.Document
                    ' Documents.Count above zero marks a Word instance already in use. That
                    ' instance is only released afterwards, never quit; a Word with no open
                    ' documents is quit and bKillWord is set.
                    oWord = DirectCast(GetOrCreateCOMObject("Word.Application"), Microsoft.Office.Interop.Word.Application)
                    If oWord IsNot Nothing Then
                        If oWord.Documents IsNot Nothing Then
                            If oWord.Documents.Count > 0 Then
                                bWordAlreadyOpen = True
                            End If
                        End If
                    End If
                    Dim nVersionMajor As Integer = 0
                    Try
                        Dim sVersion As String = oWord.Version
                        ' Takes the text before the first ".", so "16.0" gives 16. If the version
                        ' cannot be read or parsed, the value stays 0 and the branch exits as if
                        ' the version were too old.
                        nVersionMajor = CInt(sVersion.Substring(0, sVersion.IndexOf(".")))
                    Catch ex As Exception

                    End Try
                    ' Below major version 12 the branch releases or quits Word by the same rule as
                    ' after a conversion, then returns empty.
                    If nVersionMajor < 12 Then
                        Try
                            If bWordAlreadyOpen = False Then
                                Try
                                    oWord.Quit(0)
                                    bKillWord = True
                                Catch

                                End Try
                                Try
                                    Marshal.FinalReleaseComObject(oWord)
                                Catch ex As Exception
                                End Try
                                oWord = Nothing
                            Else
                                Try
                                    Marshal.ReleaseComObject(oWord)
                                Catch ex As Exception
                                End Try
                                oWord = Nothing
                            End If
                        Catch

                        End Try
                        Return System.String.Empty
                    End If
                    ' The two branches differ only in the Item argument.
                    ' wdExportDocumentWithMarkup puts the tracked-changes markup into the PDF,
                    ' while the plain call exports the document without that setting.
                    If bIncludeTrackChanges = True Then
                        oWord_RTF = Nothing
                        Try
                            oWord_RTF = oWord.Documents.Open(strOriginalFileDoc & ".RTF")
                        Catch
                        End Try
                        If oWord_RTF IsNot Nothing Then
                            Try
                                With oWord_RTF
                                    ' Closing without saving leaves the RTF as Outlook wrote it.
                                    ' Export errors are swallowed here, and the later existence
                                    ' check decides the result.
                                    .ExportAsFixedFormat(System.String.Concat(strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")), ".PDF"), Microsoft.Office.Interop.Word.WdExportFormat.wdExportFormatPDF, Item:=Microsoft.Office.Interop.Word.WdExportItem.wdExportDocumentWithMarkup)
                                    .Close(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
                                End With
                            Catch
                            End Try
                            Try
                                Marshal.FinalReleaseComObject(oWord_RTF)
                            Catch

                            End Try
                            oWord_RTF = Nothing
                        End If

                        ' Word is released or quit according to bWordAlreadyOpen, as noted where
                        ' Word is obtained.
                        If bWordAlreadyOpen = True Then
                            Try
                                Marshal.ReleaseComObject(oWord)
                            Catch

                            End Try
                            oWord = Nothing
                        Else
                            Try
                                oWord.Quit(0)
                                bKillWord = True
                            Catch

                            End Try
                            Try
                                Marshal.FinalReleaseComObject(oWord)
                            Catch

                            End Try
                            oWord = Nothing
                        End If
                    Else
                        oWord_RTF = Nothing
                        Try
                            oWord_RTF = oWord.Documents.Open(strOriginalFileDoc & ".RTF")
                        Catch
                        End Try
                        If oWord_RTF IsNot Nothing Then
                            Try
                                With oWord_RTF
                                    .ExportAsFixedFormat(System.String.Concat(strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")), ".PDF"), Microsoft.Office.Interop.Word.WdExportFormat.wdExportFormatPDF)
                                    .Close(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
                                End With
                            Catch
                            End Try
                            Try
                                Marshal.FinalReleaseComObject(oWord_RTF)
                            Catch

                            End Try
                            oWord_RTF = Nothing
                        End If

                        If bWordAlreadyOpen = True Then
                            Try
                                Marshal.ReleaseComObject(oWord)
                            Catch

                            End Try
                            oWord = Nothing
                        Else
                            Try
                                oWord.Quit(0)
                                bKillWord = True
                            Catch

                            End Try
                            Try
                                Marshal.FinalReleaseComObject(oWord)
                            Catch

                            End Try
                            oWord = Nothing
                        End If
                    End If
                    ' Success is judged only by whether the PDF file exists, not by whether the
                    ' Office calls threw.
                    Dim bExists As Boolean = False
                    Try
                        bExists = KHNetworkSecurity.NetworkSecurity.FileExists(System.String.Concat(strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")), ".PDF"))
                    Catch ex As Exception
                        Return System.String.Empty
                    End Try
                    If bExists = True Then
                        Return System.String.Concat(strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")), ".PDF")
                    Else
                        Return System.String.Empty
                    End If
                Catch ex As Exception
                    ' Any unexpected exception in the branch ends with the same Word cleanup rule
                    ' and an empty result. If oWord was never set, the Quit or Release throws and
                    ' is swallowed by its own Try.
                    Try
                        If bWordAlreadyOpen = False Then
                            Try
                                oWord.Quit(0)
                                bKillWord = True
                            Catch

                            End Try
                            Try
                                Marshal.FinalReleaseComObject(oWord)
                            Catch
                            End Try
                            oWord = Nothing
                        Else
                            Try
                                Marshal.ReleaseComObject(oWord)
                            Catch
                            End Try
                            oWord = Nothing
                        End If
                    Catch

                    End Try
                    Return System.String.Empty
                End Try
            ' These formats are opened directly by Word, with no intermediate file. Version check,
            ' export options and cleanup follow the same rules as the message branch.
            Case ".DOC", ".DOCX", ".RTF", ".TXT", ".HTM", ".HTML", ".ODT", ".MHT", ".MHTML"
                Dim oWord As Microsoft.Office.Interop.Word.Application = Nothing
                Dim bWordAlreadyOpen As Boolean
                bWordAlreadyOpen = False
                Try
                    oWord = DirectCast(GetOrCreateCOMObject("Word.Application"), Microsoft.Office.Interop.Word.Application)
                    If oWord IsNot Nothing Then
                        If oWord.Documents IsNot Nothing Then
                            If oWord.Documents.Count > 0 Then
                                bWordAlreadyOpen = True
                            End If
                        End If
                    End If
                    Dim nVersionMajor As Integer = 0
                    Try
                        Dim sVersion As String = oWord.Version
                        nVersionMajor = CInt(sVersion.Substring(0, sVersion.IndexOf(".")))
                    Catch ex As Exception

                    End Try
                    If nVersionMajor < 12 Then
                        Try
                            If bWordAlreadyOpen = False Then
                                Try
                                    oWord.Quit(0)
                                    bKillWord = True
                                Catch

                                End Try
                                Try
                                    Marshal.FinalReleaseComObject(oWord)
                                Catch ex As Exception
                                End Try
                                oWord = Nothing
                            Else
                                Try
                                    Marshal.ReleaseComObject(oWord)
                                Catch ex As Exception
                                End Try
                                oWord = Nothing
                            End If
                        Catch

                        End Try
                        Return System.String.Empty
                    End If

                    If bIncludeTrackChanges = True Then

                        Dim WordDoc As Microsoft.Office.Interop.Word.Document = Nothing
                        Try
                            ' A document that fails to open leaves WordDoc as Nothing. Export is
                            ' then skipped, and the missing PDF makes the branch return an empty
                            ' string.
                            WordDoc = oWord.Documents.Open(FileName:=strOriginalFileDoc)
                        Catch
                        End Try
                        If WordDoc IsNot Nothing Then
                            Try
                                With WordDoc
                                    .ExportAsFixedFormat(System.String.Concat(strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")), ".PDF"), Microsoft.Office.Interop.Word.WdExportFormat.wdExportFormatPDF, Item:=Microsoft.Office.Interop.Word.WdExportItem.wdExportDocumentWithMarkup)
                                    .Close(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
                                End With
                            Catch
                            End Try
                            Try
                                Marshal.FinalReleaseComObject(WordDoc)
                            Catch

                            End Try
                            WordDoc = Nothing
                        End If
                        ' A shared instance is only released; a Word this call found idle is quit,
                        ' and bKillWord is set after Quit returns.
                        If bWordAlreadyOpen = True Then
                            Try
                                Marshal.ReleaseComObject(oWord)
                            Catch

                            End Try
                            oWord = Nothing
                        Else
                            Try
                                oWord.Quit(0)
                                bKillWord = True
                            Catch

                            End Try
                            Try
                                Marshal.FinalReleaseComObject(oWord)
                            Catch

                            End Try
                            oWord = Nothing
                        End If

                    Else
                        Dim WordDoc As Microsoft.Office.Interop.Word.Document = Nothing
                        Try
                            WordDoc = oWord.Documents.Open(FileName:=strOriginalFileDoc)
                        Catch
                        End Try
                        If WordDoc IsNot Nothing Then
                            Try
                                With WordDoc
                                    .ExportAsFixedFormat(System.String.Concat(strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")), ".PDF"), Microsoft.Office.Interop.Word.WdExportFormat.wdExportFormatPDF)
                                    .Close(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
                                End With
                            Catch
                            End Try
                            Try
                                Marshal.FinalReleaseComObject(WordDoc)
                            Catch

                            End Try
                            WordDoc = Nothing
                        End If

                        If bWordAlreadyOpen = True Then
                            Try
                                Marshal.ReleaseComObject(oWord)
                            Catch

                            End Try
                            oWord = Nothing
                        Else
                            Try
                                oWord.Quit(0)
                                bKillWord = True
                            Catch

                            End Try
                            Try
                                Marshal.FinalReleaseComObject(oWord)
                            Catch

                            End Try
                            oWord = Nothing
                        End If
                    End If
                    ' The existence check of the expected PDF path decides between that path and
                    ' an empty string.
                    Dim bExists As Boolean = False
                    Try
                        bExists = KHNetworkSecurity.NetworkSecurity.FileExists(System.String.Concat(strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")), ".PDF"))
                    Catch ex As Exception
                        Return ""
                    End Try
                    If bExists = True Then
                        Return System.String.Concat(strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")), ".PDF")
                    Else
                        Return ""
                    End If

                Catch ex As Exception
                    ' Same Word cleanup rule as the normal path before the empty return.
                    Try
                        If bWordAlreadyOpen = False Then
                            Try
                                oWord.Quit(0)
                                bKillWord = True
                            Catch

                            End Try
                            Try
                                Marshal.FinalReleaseComObject(oWord)
                            Catch

                            End Try
                            oWord = Nothing
                        Else
                            Try
                                Marshal.ReleaseComObject(oWord)
                            Catch

                            End Try
                            oWord = Nothing
                        End If
                    Catch

                    End Try
                    Return System.String.Empty
                End Try

            ' PowerPoint is always started as a new instance from the constant CLSID rather than
            ' through GetOrCreateCOMObject, and it is quit afterwards without checking for other
            ' open presentations.
            Case ".PPT", ".PPTX"
                Dim oPowerPointApp As Microsoft.Office.Interop.PowerPoint.Application = Nothing
                Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
                Try
                    Const POWERPOINT_GUID As String = "{91493441-5A91-11CF-8700-00AA0060263B}"
                    ' GetTypeFromCLSID resolves the registered COM class, and
                    ' Activator.CreateInstance starts it. The result is then cast to the
                    ' PowerPoint Application interface.
                    Dim POWERPOINT_TYPE As Type = System.Runtime.InteropServices.Marshal.GetTypeFromCLSID(New Guid(POWERPOINT_GUID))
                    Dim oPowerPoint As Object = Activator.CreateInstance(POWERPOINT_TYPE)
                    oPowerPointApp = CType(oPowerPoint, Microsoft.Office.Interop.PowerPoint.Application)
                    'necessary otherwise always starts converting the next presentation before the first has finished
                    System.Windows.Forms.Application.DoEvents()
                    Dim nVersionMajor As Integer = 0
                    Try
                        Dim sVersion As String = oPowerPointApp.Version
                        nVersionMajor = CInt(sVersion.Substring(0, sVersion.IndexOf(".")))
                    Catch ex As Exception

                    End Try
                    ' Below major version 14, or when the version cannot be parsed and stays 0,
                    ' PowerPoint is quit and the branch returns empty.
                    If nVersionMajor < 14 Then
                        Try
                            If oPowerPointApp IsNot Nothing Then
                                oPowerPointApp.Quit()
                            End If
                            oPowerPointApp = Nothing
                        Catch ex4 As Exception

                        End Try
                        Return ""
                    End If

                    ' Positional arguments are ReadOnly false, Untitled false and WithWindow true.
                    ' An open failure jumps to the catch, which quits PowerPoint and returns
                    ' empty.
                    oPresentation = oPowerPointApp.Presentations.Open(strOriginalFileDoc, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)
                    'necessary otherwise always starts converting the next presentation before the first has finished
                    System.Windows.Forms.Application.DoEvents()
                    Try
                        ' Exports every slide to the PDF path with print intent, slides output and
                        ' hidden slides excluded. An export failure only shows a message box, and
                        ' the later existence check then decides the result.
                        oPresentation.ExportAsFixedFormat(System.String.Concat(strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")), ".PDF"), Microsoft.Office.Interop.PowerPoint.PpFixedFormatType.ppFixedFormatTypePDF, Microsoft.Office.Interop.PowerPoint.PpFixedFormatIntent.ppFixedFormatIntentPrint, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Interop.PowerPoint.PpPrintHandoutOrder.ppPrintHandoutVerticalFirst, Microsoft.Office.Interop.PowerPoint.PpPrintOutputType.ppPrintOutputSlides, Microsoft.Office.Core.MsoTriState.msoFalse, Nothing, Microsoft.Office.Interop.PowerPoint.PpPrintRangeType.ppPrintAll, "", False, True, True, True, False, System.Reflection.Missing.Value)
                    Catch ex3 As Exception
                        MsgBox("damn you powerpoint " & ex3.ToString & " - " & ex3.Message)
                    End Try
                    System.Windows.Forms.Application.DoEvents()
                    ' Half-second pauses after export and after Quit, together with DoEvents, give
                    ' PowerPoint time to finish before the next step.
                    Thread.Sleep(500)
                    Try
                        oPresentation.Close()
                    Catch

                    End Try
                    System.Windows.Forms.Application.DoEvents()
                    Try
                        oPowerPointApp.Quit()
                    Catch

                    End Try
                    System.Windows.Forms.Application.DoEvents()
                    Thread.Sleep(500)

                Catch ex As Exception
                    Try
                        oPresentation = Nothing
                    Catch ex1 As Exception

                    End Try
                    Try
                        If oPowerPointApp IsNot Nothing Then
                            Try
                                oPowerPointApp.Quit()
                            Catch

                            End Try
                        End If
                        oPowerPointApp = Nothing
                    Catch ex1 As Exception

                    End Try
                    Return ""
                End Try

                ' After the normal path has already called Quit, it is called again here, wrapped
                ' so that a failure on the second call is ignored.
                Try
                    oPresentation = Nothing
                Catch ex As Exception

                End Try
                Try
                    If oPowerPointApp IsNot Nothing Then
                        Try
                            oPowerPointApp.Quit()
                        Catch ex As Exception

                        End Try
                    End If
                    oPowerPointApp = Nothing
                Catch ex As Exception

                End Try
                ' As in the other branches, only the existence of the PDF file decides the
                ' returned path.
                Dim bExists As Boolean = False
                Try
                    bExists = KHNetworkSecurity.NetworkSecurity.FileExists(System.String.Concat(strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")), ".PDF"))
                Catch ex As Exception
                    Return ""
                End Try
                If bExists = True Then
                    Return System.String.Concat(strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")), ".PDF")
                Else
                    Return ""
                End If
            ' Excel is started as a new instance from the constant CLSID with no version check.
            ' The workbook is opened, exported and closed inside a single Try, so the first
            ' failure in any of them goes straight to the cleanup catch.
            Case ".XLS", ".XLSX", ".CSV", ".ODC", ".ODS"
                Dim oExcelApp As Microsoft.Office.Interop.Excel.Application = Nothing
                Dim oBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
                Try
                    Const EXCEL_GUID As String = "{00024500-0000-0000-C000-000000000046}"
                    Dim xlAppType As Type = System.Runtime.InteropServices.Marshal.GetTypeFromCLSID(New Guid(EXCEL_GUID))
                    Dim oExcel As Object = Activator.CreateInstance(xlAppType)
                    oExcelApp = CType(oExcel, Microsoft.Office.Interop.Excel.Application)
                    oBook = oExcelApp.Workbooks.Open(strOriginalFileDoc)

                    ' The arguments are the format type, the target path cut from the source, and
                    ' a third argument passed as 0.
                    oBook.ExportAsFixedFormat(Microsoft.Office.Interop.Excel.XlFixedFormatType.xlTypePDF, System.String.Concat(strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")), ".PDF"), 0)
                    ' Close(False) discards any changes so the source workbook is not rewritten
                    ' before Excel is quit.
                    oBook.Close(False)
                    oExcelApp.Quit()
                    Try
                        oBook = Nothing
                    Catch

                    End Try
                    Try
                        oExcelApp = Nothing
                    Catch

                    End Try
                    Dim bExists As Boolean = False
                    Try
                        bExists = KHNetworkSecurity.NetworkSecurity.FileExists(System.String.Concat(strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")), ".PDF"))
                    Catch ex As Exception
                        Return ""
                    End Try
                    If bExists = True Then
                        Return System.String.Concat(strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")), ".PDF")
                    Else
                        Return ""
                    End If
                Catch ex As Exception
                    ' The workbook is closed without saving and Excel is quit, each step in its
                    ' own Try, so cleanup continues past a failure.
                    Try
                        If oBook IsNot Nothing Then
                            oBook.Close(False)
                        End If
                    Catch

                    End Try
                    Try
                        oBook = Nothing
                    Catch

                    End Try
                    Try
                        If oExcelApp IsNot Nothing Then
                            oExcelApp.Quit()
                        End If
                    Catch

                    End Try
                    Try
                        oExcelApp = Nothing
                    Catch

                    End Try
                    Return ""
                End Try

            ' Unhandled extensions return the working path itself, which may now be the
            ' temp-folder copy. Being non-empty, it is what the public entry returns.
            Case Else
                Return strOriginalFileDoc
        End Select

    End Function
    ''' <summary>
    ''' Tries three ways in order and returns the first non-Nothing object: the running instance
    ''' from GetActiveObject, then GetObject with an empty path and the class name, then
    ''' CreateObject. It returns Nothing if all three fail. Because a running instance may come
    ''' back, callers check Documents.Count before deciding whether to quit. DebuggerHidden keeps
    ''' the debugger from stepping into or stopping in this method while the exceptions are
    ''' swallowed.
    ''' </summary>
    <System.Diagnostics.DebuggerHidden()> _
    Public Shared Function GetOrCreateCOMObject(ByVal sTypeName As String) As Object
        Dim myObject As Object = Nothing
        Try
            myObject = Marshal.GetActiveObject(sTypeName)
        Catch
        End Try
        If myObject IsNot Nothing Then
            Return myObject
        End If
        Try
            myObject = GetObject("", sTypeName)
        Catch
        End Try
        If myObject IsNot Nothing Then
            Return myObject
        End If
        Try
            myObject = CreateObject(sTypeName)
        Catch
        End Try
        Return myObject
    End Function
End Class
