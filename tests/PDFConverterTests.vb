Imports System.IO
Imports System.Text
Imports KHNetworkSecurity
Imports Xunit

''' <summary>
''' Converts documents as AddCaseAttachmentsFmw.AttachDocuments does: msTempFolder set, then
''' ConvertToPDF(dispatcher, track reference, version 0, include track changes, kill Word), with the
''' documents put in the stand-in document store.
''' </summary>
Public Class PDFConverterTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own root under the system temp path, made unique by a GUID, so
    ''' parallel or repeated runs never share files; Dispose removes it.
    ''' </summary>
    Private ReadOnly msRoot As String = Path.Combine(Path.GetTempPath(), "LorroRixTests", Guid.NewGuid.ToString("N"))
    Private ReadOnly msTemp As String = Path.Combine(msRoot, "temp")

    ''' <summary>
    ''' Resets shared static state on NetworkSecurity and PDFConverter for each test instance, so a
    ''' test that clears msTempFolder does not affect the others.
    ''' </summary>
    Public Sub New()
        NetworkSecurity.StoreFolder = Path.Combine(msRoot, "store")
        Directory.CreateDirectory(msTemp)
        PDFConverter.msTempFolder = msTemp
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' A recursive delete removes the store and temp folders together.
        Directory.Delete(msRoot, True)
    End Sub

    ''' <summary>
    ''' Lays a document out as store, track reference folder, name, holding the text "stored " plus
    ''' the name, which lets tests check that a fetched copy is unchanged.
    ''' </summary>
    Private Sub StoreDocument(ByVal nTrackReference As Integer, ByVal sName As String)
        Dim sFolder As String = Path.Combine(NetworkSecurity.StoreFolder, nTrackReference.ToString)
        Directory.CreateDirectory(sFolder)
        File.WriteAllText(Path.Combine(sFolder, sName), "stored " & sName)
    End Sub

    ''' <summary>
    ''' bKillWord is passed ByRef so a test can see whether the conversion set it; the dispatcher is
    ''' Nothing and the version is 0 in every call.
    ''' </summary>
    Private Function Convert(ByVal nTrackReference As Integer, ByVal bIncludeTrackChanges As Boolean, ByRef bKillWord As Boolean) As String
        Return PDFConverter.ConvertToPDF(Nothing, nTrackReference, 0, bIncludeTrackChanges, bKillWord)
    End Function

    <Fact>
    Public Sub WordDocumentBecomesPdfBesideItsCopyAndWordIsQuit()
        StoreDocument(101, "Letter.docx")
        StoreDocument(102, "Notes.rtf")
        Dim bKillWord As Boolean = False

        ' The expected PDF name swaps the document's extension for ".PDF" in the temp folder, and
        ' the fetched copy stays beside it.
        Dim sPdf As String = Convert(101, False, bKillWord)

        Assert.Equal(Path.Combine(msTemp, "Letter.PDF"), sPdf)
        Assert.True(File.Exists(Path.Combine(msTemp, "Letter.docx")))
        Dim sText As String = Encoding.ASCII.GetString(File.ReadAllBytes(sPdf))
        Assert.StartsWith("%PDF-", sText)
        Assert.Contains("Letter.docx without markup", sText)
        Assert.True(bKillWord)

        ' bKillWord is already True from the first conversion, so this call only checks the file
        ' name and the with-markup text.
        Dim sMarked As String = Convert(102, True, bKillWord)
        Assert.Equal(Path.Combine(msTemp, "Notes.PDF"), sMarked)
        Assert.Contains("Notes.rtf with markup", File.ReadAllText(sMarked))
    End Sub

    <Fact>
    Public Sub MailMessageGoesThroughOutlookRtfAndWordToPdf()
        StoreDocument(201, "Mail.msg")
        Dim bKillWord As Boolean = False

        ' A .msg is expected to go through an intermediate named Mail.msg.RTF, but the PDF is
        ' expected as Mail.PDF, with both extensions dropped.
        Dim sPdf As String = Convert(201, False, bKillWord)

        Assert.Equal(Path.Combine(msTemp, "Mail.PDF"), sPdf)
        Assert.True(File.Exists(Path.Combine(msTemp, "Mail.msg.RTF")))
        Assert.Contains("Mail.msg.RTF without markup", File.ReadAllText(sPdf))
        Assert.True(bKillWord)
    End Sub

    <Theory>
    <InlineData(301, "Photo.jpg")>
    <InlineData(302, "Slides.pptx")>
    <InlineData(303, "Figures.xlsx")>
    Public Sub UnconvertedTypesComeBackAsTheFetchedCopy(ByVal nTrackReference As Integer, ByVal sName As String)
        StoreDocument(nTrackReference, sName)
        Dim bKillWord As Boolean = False

        ' These types are expected back as the fetched copy with unchanged content, no PDF beside
        ' it, and bKillWord left False.
        Dim sResult As String = Convert(nTrackReference, False, bKillWord)

        Assert.Equal(Path.Combine(msTemp, sName), sResult)
        Assert.Equal("stored " & sName, File.ReadAllText(sResult))
        Assert.False(File.Exists(Path.ChangeExtension(sResult, ".PDF")))
        Assert.False(bKillWord)
    End Sub

    <Fact>
    Public Sub NoTempFolderOrUnknownDocumentGivesEmptyResult()
        StoreDocument(401, "Letter.docx")
        Dim bKillWord As Boolean = False

        ' Reference 999 has no folder in the store, so the result is an empty string.
        Assert.Equal("", Convert(999, False, bKillWord))

        ' With msTempFolder cleared, even a stored document gives an empty result, and nothing is
        ' written to the temp folder.
        PDFConverter.msTempFolder = ""
        Assert.Equal("", Convert(401, False, bKillWord))
        Assert.Empty(Directory.GetFiles(msTemp))
        Assert.False(bKillWord)
    End Sub
End Class
