' A header strip that shows a case code, client name and matter description, colours them by
' whether the case was found, and reports its own height. Left mouse-ups on the logo, case number
' and print areas each start a 100 ms one-shot Windows Forms timer, and the timer's Tick raises
' the matching public event. A new click while a timer is still pending replaces that timer, so a
' quick burst of clicks raises one event. Logo clicks are ignored for three seconds after Loaded.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports System.Windows.Input

Public Class ReadTopControl

    ''' <summary>
    ''' Set when Loaded fires. Until then it holds the default Date, so the three-second guard in
    ''' gIcon_MouseUp does not suppress clicks that arrive before Loaded.
    ''' </summary>
    Private dLoaded As Date

    Public Event LogoClicked()
    ''' <summary>
    ''' The three timers are WithEvents, so assigning a new timer moves the Tick handler onto it. A
    ''' left mouse-up creates the timer, and its Tick stops and drops it before raising the event.
    ''' </summary>
    Private WithEvents dtLogoClicked As System.Windows.Forms.Timer

    Public Event CaseNumberClicked()
    Private WithEvents dtCaseNumberClicked As System.Windows.Forms.Timer

    Public Event PrintClicked()
    Private WithEvents dtPrintButtonClicked As System.Windows.Forms.Timer


    ''' <summary>
    ''' Rounds the first grid row's height to whole pixels and applies it to both this control and
    ''' the grid. When the grid, its rows or a measured first row is unavailable, it falls back to
    ''' 27, and it also sets the grid to 27 unless the grid itself is missing. Example: an
    ''' ActualHeight of 26.5 rounds away from zero to 27, and 31.4 rounds to 31.
    ''' </summary>
    Public Function GetActualHeight() As Integer

        If Me.gReadTopControl Is Nothing Then Return 27
        If Me.gReadTopControl.RowDefinitions Is Nothing Then
            Me.gReadTopControl.Height = 27
            Return 27
        End If
        If Me.gReadTopControl.RowDefinitions.Count = 0 Then
            Me.gReadTopControl.Height = 27
            Return 27
        End If
        ' ActualHeight stays 0 until layout has run, so a call made before the control is rendered
        ' gets the fallback.
        If Me.gReadTopControl.RowDefinitions(0).ActualHeight = 0 Then
            Me.gReadTopControl.Height = 27
            Return 27
        End If

        Dim nRet As Integer = Math.Round(Me.gReadTopControl.RowDefinitions(0).ActualHeight, 0, MidpointRounding.AwayFromZero)
        Me.Height = nRet
        Me.gReadTopControl.Height = nRet
        Return nRet

    End Function

    ''' <summary>
    ''' bFound chooses the style. Found entries are royal blue and show sSetTooltip, or no tooltip
    ''' when it is null or empty. Not-found entries are red and always get a tooltip: the caller's
    ''' text if given, otherwise the built-in warning. The same tooltip goes on all three grids, so
    ''' hovering any field shows it.
    ''' </summary>
    Public Sub SetClientAndMatter(sCaseCode As String, sClientName As String, sMatterDescription As String, bFound As Boolean, sSetTooltip As String)

        Me.lblCaseNumber.Text = sCaseCode
        Me.lblClientName.Text = sClientName
        Me.lblMatterDescription.Text = sMatterDescription

        If (bFound) Then
            Me.lblCaseNumber.Foreground = System.Windows.Media.Brushes.RoyalBlue
            Me.lblClientName.Foreground = System.Windows.Media.Brushes.RoyalBlue
            Me.lblMatterDescription.Foreground = System.Windows.Media.Brushes.RoyalBlue

            If (String.IsNullOrEmpty(sSetTooltip)) Then
                Me.gCaseNumber.ToolTip = Nothing
                Me.gClientName.ToolTip = Nothing
                Me.gMatterDescription.ToolTip = Nothing
            Else
                Me.gCaseNumber.ToolTip = sSetTooltip
                Me.gClientName.ToolTip = sSetTooltip
                Me.gMatterDescription.ToolTip = sSetTooltip
            End If

        Else
            Me.lblCaseNumber.Foreground = System.Windows.Media.Brushes.Red
            Me.lblClientName.Foreground = System.Windows.Media.Brushes.Red
            Me.lblMatterDescription.Foreground = System.Windows.Media.Brushes.Red

            Dim sTooltip As String

            If (Not String.IsNullOrEmpty(sSetTooltip)) Then
                sTooltip = sSetTooltip
            Else
                sTooltip = "This item contains a Case Reference but" & vbCrLf & _
                "the corresponding Case Diary entry" & vbCrLf & _
                "appears to have been removed" & vbCrLf & vbCrLf & _
                "Please note that the system will not automatically set" & vbCrLf & _
                "a Case Reference when you Reply or Forward this mail"
            End If

            Me.gCaseNumber.ToolTip = sTooltip
            Me.gClientName.ToolTip = sTooltip
            Me.gMatterDescription.ToolTip = sTooltip

        End If

    End Sub


#Region "Click nicely detection"


#Region "Mouse-up => Visual event"

    ''' <summary>
    ''' A second left release within 100 ms stops and discards the pending timer and starts a fresh
    ''' one, so the event fires once, 100 ms after the last release and after this handler has
    ''' returned. The three-second start-up guard applies to the logo only.
    ''' </summary>
    Private Sub gIcon_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles gIcon.MouseUp
        If (DateAndTime.DateDiff(DateInterval.Second, dLoaded, DateTime.Now) < 3) Then
            Exit Sub
        End If

        If (e.ChangedButton = MouseButton.Left) Then

            If (dtLogoClicked IsNot Nothing) Then
                dtLogoClicked.Interval = 1000000
                dtLogoClicked.Stop()
                dtLogoClicked.Enabled = False
                dtLogoClicked = Nothing
            End If

            dtLogoClicked = New System.Windows.Forms.Timer()
            dtLogoClicked.Interval = 100
            dtLogoClicked.Enabled = True

        End If
    End Sub

    ''' <summary>
    ''' The timer is stopped and cleared before raising the event, because a Windows Forms timer
    ''' otherwise keeps ticking every interval and would raise LogoClicked repeatedly.
    ''' </summary>
    Private Sub dtLogoClicked_Tick(sender As Object, e As EventArgs) Handles dtLogoClicked.Tick

        If (dtLogoClicked IsNot Nothing) Then
            dtLogoClicked.Interval = 1000000
            dtLogoClicked.Stop()
            dtLogoClicked.Enabled = False
            dtLogoClicked = Nothing
        End If

        RaiseEvent LogoClicked()
    End Sub

    ''' <summary>
    ''' Same debounce as the logo, but with no start-up guard.
    ''' </summary>
    Private Sub gCaseNumber_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles gCaseNumber.MouseUp

        If (e.ChangedButton = MouseButton.Left) Then

            If (dtCaseNumberClicked IsNot Nothing) Then
                dtCaseNumberClicked.Interval = 1000000
                dtCaseNumberClicked.Stop()
                dtCaseNumberClicked.Enabled = False
                dtCaseNumberClicked = Nothing
            End If

            dtCaseNumberClicked = New System.Windows.Forms.Timer()
            dtCaseNumberClicked.Interval = 100
            dtCaseNumberClicked.Enabled = True

        End If
    End Sub
    Private Sub dtCaseNumberClicked_Tick(sender As Object, e As EventArgs) Handles dtCaseNumberClicked.Tick

        If (dtCaseNumberClicked IsNot Nothing) Then
            dtCaseNumberClicked.Interval = 1000000
            dtCaseNumberClicked.Stop()
            dtCaseNumberClicked.Enabled = False
            dtCaseNumberClicked = Nothing
        End If

        RaiseEvent CaseNumberClicked()
    End Sub

    ''' <summary>
    ''' Same debounce for the print area; PrintClicked is raised from the Tick below.
    ''' </summary>
    Private Sub gPrintButton_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles gPrintButton.MouseUp

        If (e.ChangedButton = MouseButton.Left) Then

            If (dtPrintButtonClicked IsNot Nothing) Then
                dtPrintButtonClicked.Interval = 1000000
                dtPrintButtonClicked.Stop()
                dtPrintButtonClicked.Enabled = False
                dtPrintButtonClicked = Nothing
            End If

            dtPrintButtonClicked = New System.Windows.Forms.Timer()
            dtPrintButtonClicked.Interval = 100
            dtPrintButtonClicked.Enabled = True

        End If
    End Sub
    Private Sub dtPrintButtonClicked_Tick(sender As Object, e As EventArgs) Handles dtPrintButtonClicked.Tick

        If (dtPrintButtonClicked IsNot Nothing) Then
            dtPrintButtonClicked.Interval = 1000000
            dtPrintButtonClicked.Stop()
            dtPrintButtonClicked.Enabled = False
            dtPrintButtonClicked = Nothing
        End If

        RaiseEvent PrintClicked()
    End Sub

#End Region

#End Region

    ''' <summary>
    ''' Starts the three-second window during which logo clicks are ignored.
    ''' </summary>
    Private Sub ReadTopControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        dLoaded = Date.Now
    End Sub


End Class
