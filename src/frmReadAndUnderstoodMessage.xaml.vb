''' <summary>
''' Warns, when a send's save options are cancelled, that the e-mail goes unsaved. Cancelled stays
''' True, keeping the options open, unless OK is pressed.
''' </summary>
Public Class frmReadAndUnderstoodMessage

    Public Property Cancelled As Boolean = True

    Public ReadOnly Property ReadAndUnderstood As Boolean
        Get
            Return cbReadAndUnderstood.IsChecked = True
        End Get
    End Property

    Public Sub New()
        InitializeComponent()
        tbMessage.Text = tbMessage.Text.Replace("case", LabelHelper.GlobalCaseLabel.ToLower)
    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        Cancelled = False
        Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Cancelled = True
        Close()
    End Sub
End Class
