' A dialog that stores a do-not-show-again choice as a "yes" or "no" string under the key returned
' by Globals.GetKHOUTLRegistryKey. The constructor reads the stored value into DoNotShowAgain, and
' each check or uncheck rewrites both the property and the stored value at once. Hovering the
' checkbox reveals tbAreYouSure. On close, the dialog logs through Globals.DoAskToLog if it stayed
' open longer than two minutes.
Imports Microsoft
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class RecipientLinkWarning2

    Public Property DoNotShowAgain As Boolean = False
    ''' <summary>
    ''' Set when the instance is constructed, because field initializers run in New, not when the
    ''' window is shown. The logged duration therefore includes any delay before display.
    ''' </summary>
    Private mnDialogLoaded As Long = Date.Now.Ticks

    Private Sub cbDoNotShowAgain_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cbDoNotShowAgain.Checked
        DoNotShowAgain = True
        Dim oKey As Microsoft.Win32.RegistryKey = Globals.GetKHOUTLRegistryKey()
        oKey.SetValue("RecipientLinkWarning_DoNotShowAgain", "yes", Microsoft.Win32.RegistryValueKind.String)
    End Sub

    Private Sub cbDoNotShowAgain_MouseEnter(sender As System.Object, e As System.Windows.Input.MouseEventArgs) Handles cbDoNotShowAgain.MouseEnter
        tbAreYouSure.Visibility = System.Windows.Visibility.Visible
    End Sub
    Private Sub cbDoNotShowAgain_MouseLeave(sender As System.Object, e As System.Windows.Input.MouseEventArgs) Handles cbDoNotShowAgain.MouseLeave
        tbAreYouSure.Visibility = System.Windows.Visibility.Collapsed
    End Sub

    Private Sub cbDoNotShowAgain_Unchecked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cbDoNotShowAgain.Unchecked
        DoNotShowAgain = False
        Dim oKey As Microsoft.Win32.RegistryKey = Globals.GetKHOUTLRegistryKey()
        oKey.SetValue("RecipientLinkWarning_DoNotShowAgain", "no", Microsoft.Win32.RegistryValueKind.String)
    End Sub


    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        Dim oKey As Microsoft.Win32.RegistryKey = Globals.GetKHOUTLRegistryKey()
        ' A missing value reads as "no", so only an explicit "yes" sets the flag.
        If (oKey.GetValue("RecipientLinkWarning_DoNotShowAgain", "no") = "yes") Then
            DoNotShowAgain = True
        Else
            DoNotShowAgain = False
        End If
    End Sub

    Private Sub RecipientLinkWarning_Closed(sender As Object, e As System.EventArgs) Handles Me.Closed
        Dim nowTicks As Long = Date.Now.Ticks
        Dim tsIgnored As New TimeSpan(nowTicks - mnDialogLoaded)
        If (tsIgnored.TotalMinutes > 2) Then
            ' User IGNORED the dialog.
            Globals.DoAskToLog(VB.TypeName(Me), "Dialog ignored for " & tsIgnored.TotalMinutes.ToString & " minutes", Nothing)
        End If
    End Sub

End Class
