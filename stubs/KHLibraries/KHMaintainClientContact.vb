' Stand-in for the maker's KHClientContactMaintenance assembly (not available here). The real
' window maintains a client contact in the case system; this one only takes the e-mail address
' and reports whether OK was pressed.
Imports System.Windows
Imports System.Windows.Controls

Namespace KHClientContactMaintenance

    Public Class KHMaintainClientContact
        Inherits Window

        ''' <summary>
        ''' True unless OK closed the window.
        ''' </summary>
        Public Property Cancelled As Boolean = True
        Private ReadOnly txtEmail As New TextBox With {.Margin = New Thickness(0, 4, 0, 8)}

        Public Sub New(ByVal sCaseCode As String, ByVal nContactID As Integer, ByVal sEmail As String)
            Title = "Client Contact"
            SizeToContent = SizeToContent.WidthAndHeight
            WindowStartupLocation = WindowStartupLocation.CenterOwner
            txtEmail.Text = sEmail

            Dim btnOk As New Button With {.Content = "OK", .Width = 75, .IsDefault = True, .Margin = New Thickness(0, 0, 6, 0)}
            Dim btnCancel As New Button With {.Content = "Cancel", .Width = 75, .IsCancel = True}
            AddHandler btnOk.Click, Sub()
                                        Cancelled = False
                                        Close()
                                    End Sub
            AddHandler btnCancel.Click, Sub() Close()

            Dim oButtons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
            oButtons.Children.Add(btnOk)
            oButtons.Children.Add(btnCancel)
            Dim oPanel As New StackPanel With {.Margin = New Thickness(10), .MinWidth = 300}
            oPanel.Children.Add(New TextBlock With {.Text = "E-mail"})
            oPanel.Children.Add(txtEmail)
            oPanel.Children.Add(oButtons)
            Content = oPanel
        End Sub
    End Class

End Namespace
