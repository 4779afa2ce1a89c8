''' <summary>
''' Warns, when the main e-mail of a send is unticked, that the e-mail itself will not be saved.
''' </summary>
Public Class frmDeselectMainEmailMessage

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
        Close()
    End Sub
End Class
