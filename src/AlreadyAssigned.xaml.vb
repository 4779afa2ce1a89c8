' A confirmation window listing matters already assigned to a case. The caller sets the case code,
' description and assigned list before showing it; Loaded copies them into the labels and list.
' The buttons set Cancelled and close, and on close a stay of over two minutes is reported to
' Globals.DoAskToLog.
Imports System.Windows

Public Class AlreadyAssigned

    ''' <summary>
    ''' Ticks taken in the constructor, not on Loaded, so the measured time includes the wait before
    ''' the window appears.
    ''' </summary>
    Dim mnDialogLoaded As Int64


    Public Property Cancelled As Boolean = True
    Public Property sCaseCode As String
    Public Property sCaseDesc As String
    Public Property oAssigned As List(Of AssignedMatter)

    Private Sub AlreadyAssigned_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        Dim oSpan As TimeSpan
        Dim nNow As Int64 = DateTime.Now.Ticks

        ' Ticks are 100 ns each, so a window open three minutes gives 1.8 billion ticks, or
        ' TotalMinutes 3, and is logged.
        oSpan = New TimeSpan(nNow - mnDialogLoaded)
        If oSpan.TotalMinutes > 2 Then Globals.DoAskToLog(TypeName(Me), "Dialog ignored for " + oSpan.TotalMinutes.ToString + " minutes", Nothing)
    End Sub

    Private Sub AlreadyAssigned_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Globals.DisableMinimizeButton(Me)

        Cancelled = True

        lblCaseCode.Text = sCaseCode
        lblCaseDesc.Text = sCaseDesc
        lvMatters.ItemsSource = oAssigned
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Cancelled = True
        Me.Close()
    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        ' Only this button clears Cancelled; closing the window any other way leaves it True.
        Cancelled = False
        Me.Close()
    End Sub

    Public Sub New(sCaseLabel As String, sClientLabel As String, sAssociateLabel As String)

        mnDialogLoaded = DateTime.Now.Ticks

        LabelHelper.GlobalCaseLabel = sCaseLabel
        LabelHelper.GlobalClientLabel = sClientLabel
        LabelHelper.GlobalAssociateLabel = sAssociateLabel

        InitializeComponent()
    End Sub

End Class
