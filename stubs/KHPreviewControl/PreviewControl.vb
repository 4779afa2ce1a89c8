' Stand-in for the maker's KHPreviewControl assembly (not available here). The real control
' renders documents; this plain one only says which file and type it would render. Only the
' members that LorroRix calls are written.
Imports System.Windows.Controls

Namespace KHPreviewControl

    Public Class PreviewControl
        Inherits UserControl

        ''' <summary>
        ''' The PDF engine the host chose (Globals.GetAdobeViewer); shown beside a PDF's name.
        ''' </summary>
        Public Shared Property AdobePreviewer As String

        Public Event PDFZoomSettingChanged()

        Private ReadOnly moText As New TextBlock With {.TextWrapping = Windows.TextWrapping.Wrap, .Margin = New Windows.Thickness(4)}
        Private mbFitToWidth As Boolean = True
        Private mdZoomFactor As Double = 100

        Public Sub New()
            Content = moText
        End Sub

        Public Property PDFFitToWidth As Boolean
            Get
                Return mbFitToWidth
            End Get
            Set(value As Boolean)
                If value = mbFitToWidth Then Exit Property
                mbFitToWidth = value
                RaiseEvent PDFZoomSettingChanged()
            End Set
        End Property

        Public Property PDFZoomFactor As Double
            Get
                Return mdZoomFactor
            End Get
            Set(value As Double)
                If value = mdZoomFactor Then Exit Property
                mdZoomFactor = value
                RaiseEvent PDFZoomSettingChanged()
            End Set
        End Property

        Public Sub PreviewFile(ByVal sCaller As String, ByVal sFile As String, ByVal sType As String, ByVal sSearch As String, ByVal nTrackReference As Integer)
            Dim sText As String = "Preview of " & sFile & " (" & sType & ")"
            If sType = "PDF" AndAlso Not String.IsNullOrEmpty(AdobePreviewer) Then sText &= " with " & AdobePreviewer
            If nTrackReference <> 0 Then sText &= ", track reference " & nTrackReference.ToString
            If Not String.IsNullOrEmpty(sSearch) Then sText &= ", highlighting """ & sSearch & """"
            moText.Text = sText
        End Sub

        Public Sub Clear()
            moText.Text = ""
        End Sub
    End Class

End Namespace
