' Stand-ins for the PowerPoint, Excel and Office core interop types that PDFConverter names.
' PDFConverter creates PowerPoint and Excel by CLSID, which needs COM; with none here, these only
' declare the members it calls, with nothing behind them.
Namespace Microsoft.Office.Core

    Public Enum MsoTriState
        msoTrue = -1
        msoFalse = 0
    End Enum

End Namespace

Namespace Microsoft.Office.Interop.PowerPoint

    Public Enum PpFixedFormatType
        ppFixedFormatTypePDF = 2
    End Enum

    Public Enum PpFixedFormatIntent
        ppFixedFormatIntentPrint = 2
    End Enum

    Public Enum PpPrintHandoutOrder
        ppPrintHandoutVerticalFirst = 1
    End Enum

    Public Enum PpPrintOutputType
        ppPrintOutputSlides = 1
    End Enum

    Public Enum PpPrintRangeType
        ppPrintAll = 1
    End Enum

    Public Interface Application
        ReadOnly Property Version As String
        ReadOnly Property Presentations As Presentations
        Sub Quit()
    End Interface

    Public Interface Presentations
        Function Open(FileName As String, [ReadOnly] As Core.MsoTriState, Untitled As Core.MsoTriState, WithWindow As Core.MsoTriState) As Presentation
    End Interface

    Public Interface Presentation
        Sub ExportAsFixedFormat(Path As String, FixedFormatType As PpFixedFormatType, Intent As PpFixedFormatIntent,
                                FrameSlides As Core.MsoTriState, HandoutOrder As PpPrintHandoutOrder, OutputType As PpPrintOutputType,
                                PrintHiddenSlides As Core.MsoTriState, PrintRange As Object, RangeType As PpPrintRangeType,
                                SlideShowName As String, IncludeDocProperties As Boolean, KeepIRMSettings As Boolean,
                                DocStructureTags As Boolean, BitmapMissingFonts As Boolean, UseISO19005_1 As Boolean,
                                ExternalExporter As Object)
        Sub Close()
    End Interface

End Namespace

Namespace Microsoft.Office.Interop.Excel

    Public Enum XlFixedFormatType
        xlTypePDF = 0
    End Enum

    Public Interface Application
        ReadOnly Property Workbooks As Workbooks
        Sub Quit()
    End Interface

    Public Interface Workbooks
        Function Open(Filename As String) As Workbook
    End Interface

    Public Interface Workbook
        ''' <summary>
        ''' Filename and Quality are required here, while in Excel every argument after Type is
        ''' optional and more follow, such as IncludeDocProperties.
        ''' </summary>
        Sub ExportAsFixedFormat(Type As XlFixedFormatType, Filename As Object, Quality As Object)
        ''' <summary>
        ''' SaveChanges is required here, while Excel's Workbook.Close leaves all its arguments
        ''' optional.
        ''' </summary>
        Sub Close(SaveChanges As Object)
    End Interface

End Namespace
