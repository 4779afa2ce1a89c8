' Stand-in for Word and its interop assembly (Microsoft.Office.Interop.Word). Word itself is a
' host program that is not rebuilt here: this plain one opens files by name and exports each as a
' one-page PDF that names the source document. CreateObject("Word.Application") finds it by its
' ProgId.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text

Namespace Microsoft.Office.Interop.Word

    Public Enum WdExportFormat
        wdExportFormatPDF = 17
    End Enum

    Public Enum WdExportItem
        wdExportDocumentContent = 0
        wdExportDocumentWithMarkup = 7
    End Enum

    Public Enum WdSaveOptions
        wdDoNotSaveChanges = 0
    End Enum

    <ProgId("Word.Application")>
    Public Class Application
        Public ReadOnly Property Documents As New Documents
        Public ReadOnly Property Version As String = "16.0"

        Public Sub Quit(Optional ByVal SaveChanges As Object = Nothing)
            Documents.CloseAll()
        End Sub
    End Class

    Public Class Documents
        Private ReadOnly colOpen As New List(Of Document)

        Public ReadOnly Property Count As Integer
            Get
                Return colOpen.Count
            End Get
        End Property

        ''' <summary>
        ''' Throws, as Word does, when the file is not there.
        ''' </summary>
        Public Function Open(ByVal FileName As String) As Document
            If Not File.Exists(FileName) Then Throw New FileNotFoundException("Word cannot find " & FileName, FileName)
            Dim oDocument As New Document(Me, FileName)
            colOpen.Add(oDocument)
            Return oDocument
        End Function

        Friend Sub Remove(ByVal oDocument As Document)
            colOpen.Remove(oDocument)
        End Sub

        Friend Sub CloseAll()
            colOpen.Clear()
        End Sub
    End Class

    Public Class Document
        Private ReadOnly moDocuments As Documents
        Private ReadOnly msFullName As String

        Friend Sub New(ByVal oDocuments As Documents, ByVal sFullName As String)
            moDocuments = oDocuments
            msFullName = sFullName
        End Sub

        ''' <summary>
        ''' Writes a one-page PDF naming this document and whether its markup is included.
        ''' </summary>
        Public Sub ExportAsFixedFormat(ByVal OutputFileName As String, ByVal ExportFormat As WdExportFormat,
                                       Optional ByVal Item As WdExportItem = WdExportItem.wdExportDocumentContent)
            Dim sMarkup As String = If(Item = WdExportItem.wdExportDocumentWithMarkup, "with markup", "without markup")
            File.WriteAllBytes(OutputFileName, OnePagePdf(Path.GetFileName(msFullName) & " " & sMarkup))
        End Sub

        Public Sub Close(Optional ByVal SaveChanges As Object = Nothing)
            moDocuments.Remove(Me)
        End Sub

        ''' <summary>
        ''' A PDF 1.4 file of one A4 page with one line of Helvetica, which every reader has, so no
        ''' font is embedded.
        ''' </summary>
        Private Shared Function OnePagePdf(ByVal sLine As String) As Byte()
            Dim sEscaped As String = sLine.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)")
            Dim sStream As String = "BT /F1 12 Tf 72 770 Td (" & sEscaped & ") Tj ET"
            Dim sObjects() As String = {
                "<< /Type /Catalog /Pages 2 0 R >>",
                "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
                "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Contents 4 0 R /Resources << /Font << /F1 5 0 R >> >> >>",
                "<< /Length " & Encoding.ASCII.GetByteCount(sStream) & " >>" & vbLf & "stream" & vbLf & sStream & vbLf & "endstream",
                "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica >>"}
            Dim oPdf As New StringBuilder("%PDF-1.4" & vbLf)
            Dim colOffsets As New List(Of Integer)
            For nObject As Integer = 0 To sObjects.Length - 1
                colOffsets.Add(Encoding.ASCII.GetByteCount(oPdf.ToString))
                oPdf.Append((nObject + 1) & " 0 obj" & vbLf & sObjects(nObject) & vbLf & "endobj" & vbLf)
            Next
            Dim nXref As Integer = Encoding.ASCII.GetByteCount(oPdf.ToString)
            oPdf.Append("xref" & vbLf & "0 " & (sObjects.Length + 1) & vbLf & "0000000000 65535 f " & vbLf)
            For Each nOffset As Integer In colOffsets
                oPdf.Append(nOffset.ToString("0000000000") & " 00000 n " & vbLf)
            Next
            oPdf.Append("trailer" & vbLf & "<< /Size " & (sObjects.Length + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & nXref & vbLf & "%%EOF" & vbLf)
            Return Encoding.ASCII.GetBytes(oPdf.ToString)
        End Function
    End Class

End Namespace
