' Stand-in for the maker's KHDTSearch assembly (not available here): the document-to-HTML
' converter behind Globals.GetPreviewDoc. It reads plain-text formats and the text of Open XML
' documents; binary Office formats are beyond it and reported as errors.
Imports System.IO
Imports System.IO.Compression
Imports System.Text.RegularExpressions

Namespace KHDTSearch

    Public Class Converter

        Public Property BeforeHit As String
        Public Property AfterHit As String
        Public Property InputFile As String
        Public Property InputFields As String
        Public Property Hits As String
        Public Property AlphabetLocation As String
        Public Property OutputToString As Boolean
        Public Property OutputFile As String
        Public Property OutputFormat As Integer
        Public Property TimeoutSeconds As Integer
        Public Property MaxSize As Long
        Public ReadOnly Property ErrorCount As Integer
        Public ReadOnly Property Errors As String = ""

        ''' <summary>
        ''' Writes InputFile's text to OutputFile as HTML, or sets ErrorCount and Errors.
        ''' </summary>
        Public Sub Execute()
            _ErrorCount = 0
            _Errors = ""
            Dim sText As String
            Try
                If MaxSize > 0 AndAlso New FileInfo(InputFile).Length > MaxSize Then
                    Throw New InvalidDataException("The file is larger than " & MaxSize & " bytes.")
                End If
                Select Case Path.GetExtension(InputFile).ToUpperInvariant
                    Case ".TXT", ".INI"
                        sText = File.ReadAllText(InputFile)
                    Case ".RTF"
                        sText = RtfText(File.ReadAllText(InputFile))
                    Case ".DOCX"
                        sText = OpenXmlText(InputFile, "word/document.xml", "w:p")
                    Case ".XLSX"
                        sText = OpenXmlText(InputFile, "xl/sharedStrings.xml", "si")
                    Case ".PPTX"
                        sText = OpenXmlText(InputFile, "ppt/slides/slide", "a:p")
                    Case Else
                        Throw New InvalidDataException("The format of " & Path.GetFileName(InputFile) & " cannot be read.")
                End Select
                File.WriteAllText(OutputFile, "<html><body><pre>" & Net.WebUtility.HtmlEncode(sText) & "</pre></body></html>", Text.Encoding.UTF8)
            Catch ex As Exception
                _ErrorCount = 1
                _Errors = ex.Message
            End Try
        End Sub

        ''' <summary>
        ''' Drops groups of destinations (fonts, colours, styles), control words and braces.
        ''' </summary>
        Private Shared Function RtfText(ByVal sRtf As String) As String
            Dim sText As String = Regex.Replace(sRtf, "\{\\\*[^{}]*\}|\{\\(fonttbl|colortbl|stylesheet|info)(\{[^{}]*\}|[^{}])*\}", "")
            sText = Regex.Replace(sText, "\\(par|line)\b ?", vbLf)
            sText = Regex.Replace(sText, "\\'([0-9a-fA-F]{2})", Function(m) ChrW(Convert.ToInt32(m.Groups(1).Value, 16)))
            sText = Regex.Replace(sText, "\\([{}\\])", "$1")
            sText = Regex.Replace(sText, "\\[a-zA-Z]+-?\d* ?|[{}]", "")
            Return sText.Trim
        End Function

        ''' <summary>
        ''' The text of the archive's XML parts whose names start with sPart, a line for each
        ''' sBreakTag element.
        ''' </summary>
        Private Shared Function OpenXmlText(ByVal sFile As String, ByVal sPart As String, ByVal sBreakTag As String) As String
            Dim oText As New Text.StringBuilder
            Using oZip As ZipArchive = ZipFile.OpenRead(sFile)
                For Each oEntry As ZipArchiveEntry In oZip.Entries.OrderBy(Function(o) o.FullName)
                    If Not oEntry.FullName.StartsWith(sPart, StringComparison.OrdinalIgnoreCase) Then Continue For
                    Using oReader As New StreamReader(oEntry.Open())
                        Dim sXml As String = Regex.Replace(oReader.ReadToEnd, "</" & sBreakTag & ">", vbLf)
                        oText.Append(Net.WebUtility.HtmlDecode(Regex.Replace(sXml, "<[^>]+>", "")))
                    End Using
                Next
            End Using
            Return oText.ToString.Trim
        End Function

    End Class

End Namespace
