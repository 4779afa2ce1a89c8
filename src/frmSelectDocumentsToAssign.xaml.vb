' A WPF dialog where the user picks which attachments to assign to a case, sets diary and action
' options, and previews the chosen file. The caller sets the public properties first (CaseCode,
' colAttachments, oQ, option flags), and Loaded copies them into the controls. OK, or the
' 15-minute idle timer, writes the controls back into the properties and refills colAttachments
' with the ticked entries. Cancel, or closing while Cancelled is still True, resets the options
' and empties colAttachments. Short-lived WinForms timers defer the preview, the folder-tree load
' and the main-mail warning, and KillMyTimers stops them all. Window state, PDF zoom and
' acknowledgement flags are kept in the registry.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports System.Windows.Input
Imports System.Collections.Generic
Imports KHPreviewControl
Imports KHDocFolderTree


Partial Public Class frmSelectDocumentsToAssign

    Inherits Window
    ''' <summary>
    ''' Ticks taken in the constructor; Closed subtracts them from the close time to find how long
    ''' the dialog stayed open.
    ''' </summary>
    Dim mnDialogLoaded As Int64
    ''' <summary>
    ''' Ticks of the last left-button press on the window; MouseDown compares each new press against
    ''' it.
    ''' </summary>
    Dim mnLastHeaderLeftButtonUp As Int64
    Dim gbHeaderDoubleClicked As Boolean
    Public Property CaseCode As String
    Public Property CaseDesc As String
    ''' <summary>
    ''' Starts True, so closing by any route other than DoOKClick counts as a cancel and Closing
    ''' resets the outputs.
    ''' </summary>
    Property Cancelled As Boolean = True
    ''' <summary>
    ''' Both the input list shown to the user and the output of ticked entries; it must be set
    ''' before the dialog loads, because Loaded copies it and Closing and Cancel clear it.
    ''' </summary>
    Property colAttachments As List(Of AttachmentEntry)
    Property UseFileDate As Boolean
    Property SelectedDate As Date
    Property DiaryDescription As String
    Property SingleAction As Boolean
    Property SetComplete As Boolean
    Property SetGenerated As Boolean
    Property DeleteMailAfterSaving As Boolean
    Property RetainSelection As Boolean
    Property StripEmailChain As Boolean
    Property ApplyEmailDateToAllAttachments As Boolean
    ''' <summary>
    ''' When set, Loaded takes six checkbox defaults from it instead of from the matching
    ''' properties.
    ''' </summary>
    Property oQ As AssignToCaseQuestion
    ''' <summary>
    ''' Raised by ChangedWorktype after the new work type code is stored and before the action
    ''' combo's binding is refreshed.
    ''' </summary>
    Public Event WorkTypeChanged(oAttachmentEntry As AttachmentEntry)
    ''' <summary>
    ''' The handler fills oDS by reference, and Loaded keeps the result in moDocFolders for
    ''' dfControl_GetTreeView.
    ''' </summary>
    Public Event GetDocFolderTree(sMatter As String, ByRef oDS As DataSet)
    ''' <summary>
    ''' Path most recently passed to SubmitPreview; the preview tick reads it, so only the latest
    ''' request inside the delay is shown.
    ''' </summary>
    Dim msPreviewDoc As String = ""
    ''' <summary>
    ''' Being WithEvents, each new timer assigned here is hooked to tmrSelectionChanged_Tick, and
    ''' the replaced one is unhooked.
    ''' </summary>
    Dim WithEvents tmrSelectionChanged As System.Windows.Forms.Timer
    Dim WithEvents tmrLoadDocFolders As System.Windows.Forms.Timer
    Dim mbUseDocFolders As Boolean
    Dim moDocFolders As DataSet = Nothing
    Dim moMultiSelectDocFolders As Xml.XmlDocument = Nothing
    Dim moPreviouslyLoadedAdobes As New Dictionary(Of Int32, Process)
    ''' <summary>
    ''' Runs 900000 ms, which is 15 minutes; its tick calls DoOKClick, so an untouched dialog
    ''' submits its current choices and closes.
    ''' </summary>
    Dim WithEvents mtIdleDialog As System.Windows.Forms.Timer
    ''' <summary>
    ''' Set from the constructor; True turns on the cancel confirmation and the warning when the
    ''' main mail file is clicked.
    ''' </summary>
    Dim mbForSend As Boolean = False
    Dim WithEvents mtMainMailItemDeselected As System.Windows.Forms.Timer

    ''' <summary>
    ''' Stays Nothing until dfControl raises MultiSelectChanged.
    ''' </summary>
    Public ReadOnly Property MultiSelectDocFolders As Xml.XmlDocument
        Get
            Return moMultiSelectDocFolders
        End Get
    End Property

    Public Property UseDocFolders As Boolean
        Get
            Return mbUseDocFolders
        End Get
        Set(value As Boolean)
            mbUseDocFolders = value
        End Set
    End Property

    ''' <summary>
    ''' Computed from ActualWidth on every read. Before layout (width 0), or at 1000 px or more, the
    ''' columns split 7*:3*, so at 1200 px the left one takes 70% of the star space. Below 1000 px
    ''' the left column is 1* beside a fixed 298 px right column.
    ''' </summary>
    Public Property LeftGridWidth As GridLength
        Get
            Dim glMin = New GridLength(7, GridUnitType.Star)
            If Me.ActualWidth <= 0 Then Return glMin
            If Me.ActualWidth < 1000 Then
                Return New GridLength(1, GridUnitType.Star)
            Else
                Return glMin
            End If
        End Get
        Set(value As GridLength)

        End Set
    End Property

    ''' <summary>
    ''' Pairs with LeftGridWidth: 3* at 1000 px or more (or before layout), or a fixed 298 px when
    ''' the window is narrower, leaving the rest to the left column.
    ''' </summary>
    Public Property RightGridWidth As GridLength
        Get
            Dim glMin = New GridLength(3, GridUnitType.Star)
            If Me.ActualWidth <= 0 Then Return glMin
            If Me.ActualWidth < 1000 Then
                Return New GridLength(298, GridUnitType.Pixel)
            Else
                Return glMin
            End If
        End Get
        Set(value As GridLength)

        End Set
    End Property

    ''' <summary>
    ''' Stores only whether the window is maximized, as "yes" or "no"; Loaded reads it back. Size
    ''' and position are not stored.
    ''' </summary>
    Private Sub SaveWindowState()
        Dim oReg As Microsoft.Win32.RegistryKey
        oReg = Globals.GetKHOUTLRegistryKey
        If Me.WindowState = Windows.WindowState.Maximized Then
            oReg.SetValue("frmSelectDocumentsToAssign_maximized", "yes", Microsoft.Win32.RegistryValueKind.String)
        Else
            oReg.SetValue("frmSelectDocumentsToAssign_maximized", "no", Microsoft.Win32.RegistryValueKind.String)
        End If
    End Sub

    ''' <summary>
    ''' KillMyTimers is safe to call again after Closing, because it skips fields already set to
    ''' Nothing. For example, a dialog left open for 3.5 minutes passes the 2-minute check and gets
    ''' logged.
    ''' </summary>
    Private Sub frmSelectDocumentsToAssign_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        KillMyTimers()
        Dim nOpenEndTicks As Int64 = Date.Now.Ticks
        Dim ts As New TimeSpan(nOpenEndTicks - mnDialogLoaded)
        If ts.TotalMinutes > 2 Then
            DoAskToLog(TypeName(Me), "Dialog ignored for " & ts.TotalMinutes.ToString & " minutes", Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Runs on every close, including the Close calls in DoOKClick and btnCancel_Click. The reset
    ''' happens only while Cancelled is still True, so values saved by DoOKClick survive.
    ''' </summary>
    Private Sub frmSelectDocumentsToAssign_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        KillMyTimers()
        SaveWindowState()
        If Me.Cancelled Then
            DiaryDescription = ""
            UseFileDate = True
            SelectedDate = Date.Today
            SingleAction = False
            StripEmailChain = False
            SetComplete = False
            SetGenerated = False
            ApplyEmailDateToAllAttachments = False
            Me.Cancelled = True
            colAttachments.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Lets the window be dragged from anywhere. A press within 2,000,000 ticks (200 ms) of the
    ''' previous one sets gbHeaderDoubleClicked instead of dragging. For example, presses 150 ms
    ''' apart differ by 1,500,000 ticks, so no DragMove happens. If the clock moved backwards, the
    ''' baseline is reset with no drag.
    ''' </summary>
    Private Sub frmSelectDocumentsToAssign_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseDown
        Dim bTimer As Boolean
        gbHeaderDoubleClicked = False
        bTimer = False
        If (e.LeftButton = Windows.Input.MouseButtonState.Pressed) Then
            Dim nNow As Int64 = Now().Ticks
            If nNow < mnLastHeaderLeftButtonUp Then
                mnLastHeaderLeftButtonUp = nNow
                Exit Sub
            End If
            If nNow - mnLastHeaderLeftButtonUp < 2000000 Then
                bTimer = True
            End If
            mnLastHeaderLeftButtonUp = nNow
            If bTimer = False Then
                Me.DragMove()
            Else
                gbHeaderDoubleClicked = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each of the four timers is stopped, disposed and set to Nothing, so later calls skip it.
    ''' Each step has its own Try, so a failure on one timer does not leave the others running.
    ''' </summary>
    Public Sub KillMyTimers()
        If Not mtIdleDialog Is Nothing Then
            Try
                mtIdleDialog.Stop()
            Catch ex As Exception

            End Try
            Try
                mtIdleDialog.Dispose()
            Catch ex As Exception

            End Try
            mtIdleDialog = Nothing
        End If

        If Not tmrSelectionChanged Is Nothing Then
            Try
                tmrSelectionChanged.Stop()
            Catch ex As Exception

            End Try
            Try
                tmrSelectionChanged.Dispose()
            Catch ex As Exception

            End Try
            tmrSelectionChanged = Nothing
        End If

        If Not tmrLoadDocFolders Is Nothing Then
            Try
                tmrLoadDocFolders.Stop()
            Catch ex As Exception

            End Try
            Try
                tmrLoadDocFolders.Dispose()
            Catch ex As Exception

            End Try
            tmrLoadDocFolders = Nothing
        End If

        If Not mtMainMailItemDeselected Is Nothing Then
            Try
                mtMainMailItemDeselected.Stop()
            Catch ex As Exception

            End Try
            Try
                mtMainMailItemDeselected.Dispose()
            Catch ex As Exception

            End Try
            mtMainMailItemDeselected = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Stops all timers first, so a pending preview or idle submit cannot fire while the
    ''' confirmation is up.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        KillMyTimers()
        Dim bDoQuestion = True
        Dim RegKey As Microsoft.Win32.RegistryKey = GetKHOUTLRegistryKey()
        ' In send mode, the confirmation window appears until the registry flag has been stored as
        ' "True". bDoQuestion False means the window is shown.
        If mbForSend Then
            If RegKey.GetValue("SendWithOptionsCancelReadAndUnderstood", "False") <> "True" Then
                bDoQuestion = False
            End If
        End If

        If Not bDoQuestion Then
            Dim bCancel As Boolean
            Dim CancelWindow As frmReadAndUnderstoodMessage = Nothing
            bCancel = True
            CancelWindow = New frmReadAndUnderstoodMessage
            CancelWindow.Owner = Window.GetWindow(Me)
            CancelWindow.ShowDialog()
            ' The acknowledgement is recorded whether or not the user then goes ahead with the
            ' cancel.
            bCancel = CancelWindow.Cancelled
            If (CancelWindow.ReadAndUnderstood = True) Then
                RegKey.SetValue("SendWithOptionsCancelReadAndUnderstood", "True")
                RegKey.SetValue("SendWithOptionsCancelReadAndUnderstoodDate", DateTime.Now.ToString("yyyy-MM-dd"))
                DoAskToLog(TypeName(Window.GetWindow(Me)), "User checked Read and Understook message on Cancel Button", Nothing)
            End If
            CancelWindow = Nothing
            If bCancel Then
                ' The dialog stays open, so the idle auto-submit that KillMyTimers ended starts again.
                mtIdleDialog = New System.Windows.Forms.Timer()
                ' Same 15-minute interval as the constructor; assigning the WithEvents field hooks
                ' mtIdleDialog_Tick to the new timer.
                mtIdleDialog.Interval = 900000
                mtIdleDialog.Start()
                Exit Sub
            End If
        End If

        ' Reset the outputs to their cancel defaults before closing, so Closing finds Cancelled
        ' True and repeats the same resets.
        DiaryDescription = ""
        UseFileDate = True
        SelectedDate = Date.Today
        SingleAction = False
        StripEmailChain = False
        SetComplete = False
        SetGenerated = False
        ApplyEmailDateToAllAttachments = False
        Me.Cancelled = True
        colAttachments.Clear()
        Me.Close()

    End Sub

    ''' <summary>
    ''' Copies every option control into its property, then rebuilds colAttachments from the list
    ''' rows whose Selected is True, keeping list order. If none are ticked, colAttachments ends
    ''' empty even though Cancelled is False.
    ''' </summary>
    Private Sub DoOKClick()
        KillMyTimers()
        DiaryDescription = txtDiaryDescription.Text
        UseFileDate = chkUseFileDate.IsChecked
        SelectedDate = dpDiaryDate.SelectedDate
        SingleAction = chkSingleAction.IsChecked
        StripEmailChain = chkStripEmailChain.IsChecked
        SetComplete = chkComplete.IsChecked
        SetGenerated = chkGenerated.IsChecked
        DeleteMailAfterSaving = chkDelemail.IsChecked
        ApplyEmailDateToAllAttachments = chkUseEmailDateForAttachments.IsChecked
        RetainSelection = chkRetain.IsChecked
        ' Set before Close so that Closing keeps the values just read.
        Cancelled = False
        colAttachments.Clear()

        For Each oAttachment As AttachmentEntry In lvDocuments.Items
            If oAttachment.Selected Then
                colAttachments.Add(oAttachment)
            End If
        Next
        Me.Close()
    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click

        DoOKClick()

    End Sub
    ''' <summary>
    ''' Copies the code and description of the class at the combo's SelectedIndex into the row's
    ''' AttachmentEntry. It relies on the combo listing colDocumentClasses in the same order.
    ''' </summary>
    Private Sub ChangedClass(oSender As Object, e As RoutedEventArgs)
        If oSender Is Nothing Then Exit Sub
        If Not TypeOf (oSender) Is ComboBox Then Exit Sub
        If CType(oSender, ComboBox).DataContext Is Nothing Then Exit Sub
        Dim oAttachmentEntry As AttachmentEntry = TryCast(oSender.DataContext, AttachmentEntry)
        If Not oAttachmentEntry Is Nothing Then
            oAttachmentEntry.ClassCode = oAttachmentEntry.colDocumentClasses(oSender.SelectedIndex).Code
            oAttachmentEntry.ClassDescription = oAttachmentEntry.colDocumentClasses(oSender.SelectedIndex).Description
        End If
    End Sub
    ''' <summary>
    ''' Stores the chosen work type, lets listeners react, resets the row's action selection,
    ''' refreshes the sibling action combo, and previews the row's file again.
    ''' </summary>
    Private Sub ChangedWorktype(oSender As Object, e As RoutedEventArgs)

        If oSender Is Nothing Then Exit Sub
        If Not TypeOf (oSender) Is ComboBox Then Exit Sub
        If CType(oSender, ComboBox).DataContext Is Nothing Then Exit Sub
        Dim oAttachmentEntry As AttachmentEntry = TryCast(CType(oSender, ComboBox).DataContext, AttachmentEntry)
        If oAttachmentEntry Is Nothing Then Exit Sub

        oAttachmentEntry.ActionWorkType = oAttachmentEntry.colWorkTypes(oSender.SelectedIndex).WKCODE
        RaiseEvent WorkTypeChanged(oAttachmentEntry)

        Dim oB As System.Windows.Data.BindingExpression = Nothing
        Dim oi As ComboBox
        ' -1 marks "no action" when the work type has no template actions; otherwise the first
        ' action, index 0, is chosen.
        If oAttachmentEntry.colTemplateActions.Count = 0 Then
            oAttachmentEntry.SelectedActionCode = -1
        Else
            oAttachmentEntry.SelectedActionCode = 0
        End If
        ' The action combo is taken as the second child of the work-type combo's parent panel, so
        ' the two must stay siblings in that order.
        oi = oSender.parent.children.item(1)
        ' Each step has its own Try, so a failure clearing the selection does not stop the
        ' ItemsSource refresh or the reselection of the first item.
        Try
            oi.SelectedItem = Nothing
        Catch ex As Exception

        End Try
        Try
            oi.SelectedIndex = -1
        Catch ex As Exception

        End Try
        Try
            oB = oi.GetBindingExpression(ComboBox.ItemsSourceProperty)
            If Not oB Is Nothing Then oB.UpdateTarget()
        Catch ex As Exception

        End Try
        Try
            If oi.Items.Count > 0 Then
                oi.SelectedIndex = 0
            End If
        Catch ex As Exception

        End Try


        SubmitPreview(oAttachmentEntry.FilePath)
    End Sub
    ''' <summary>
    ''' The bounds check skips the update when SelectedIndex is -1 or beyond colTemplateActions, for
    ''' example while the list is being refilled.
    ''' </summary>
    Private Sub ChangedAction(oSender As Object, e As RoutedEventArgs)
        If oSender Is Nothing Then Exit Sub
        If Not TypeOf (oSender) Is ComboBox Then Exit Sub
        If CType(oSender, ComboBox).DataContext Is Nothing Then Exit Sub
        Dim oAttachmentEntry As AttachmentEntry = TryCast(CType(oSender, ComboBox).DataContext, AttachmentEntry)
        If oAttachmentEntry Is Nothing Then Exit Sub
        If Not oSender Is Nothing AndAlso TypeOf (oSender) Is ComboBox AndAlso CType(oSender, ComboBox).SelectedIndex > -1 AndAlso Not oAttachmentEntry Is Nothing AndAlso Not oAttachmentEntry.colTemplateActions Is Nothing AndAlso oAttachmentEntry.colTemplateActions.Count > CType(oSender, ComboBox).SelectedIndex Then
            oAttachmentEntry.ActionCode = oAttachmentEntry.colTemplateActions(oSender.SelectedIndex).ActionCode
        End If
    End Sub

    ''' <summary>
    ''' Records the open time before InitializeComponent, so the Closed timing includes building the
    ''' window.
    ''' </summary>
    Public Sub New(bForSend As Boolean)
        mnDialogLoaded = Date.Now.Ticks

        ' This call is required by the designer.
        InitializeComponent()
        mbForSend = bForSend
        Me.Title = "Select documents to Assign to this " & LabelHelper.GlobalCaseLabel
        PreviewControl.AdobePreviewer = GetAdobeViewer()

        ' Stops and disposes any existing idle timer before a new one is made.
        If Not mtIdleDialog Is Nothing Then
            Try
                mtIdleDialog.Stop()
            Catch ex As Exception

            End Try
            Try
                mtIdleDialog.Dispose()
            Catch ex As Exception

            End Try
            mtIdleDialog = Nothing
        End If
        ' Restores the saved PDF zoom before the idle timer starts.
        SetPreviewPDFZoom()
        mtIdleDialog = New System.Windows.Forms.Timer()
        mtIdleDialog.Interval = 900000
        mtIdleDialog.Start()

        ' Loaded is wired here rather than with Handles.
        AddHandler Me.Loaded, AddressOf frmSelectDocumentsToAssign_Loaded
    End Sub

    ''' <summary>
    ''' Shows what the caller set: the options from oQ when given, else from the properties. The
    ''' list shows a copy of colAttachments, because DoOKClick refills colAttachments from it.
    ''' </summary>
    Private Sub frmSelectDocumentsToAssign_Loaded(sender As Object, e As RoutedEventArgs)
        Dim oReg As Microsoft.Win32.RegistryKey = GetKHOUTLRegistryKey()
        ' A missing value defaults to "no", so the window opens normal-sized.
        If oReg.GetValue("frmSelectDocumentsToAssign_maximized", "no") = "yes" Then
            Me.WindowState = Windows.WindowState.Maximized
        End If

        If oQ IsNot Nothing Then
            chkComplete.IsChecked = oQ.AssignAsCompleteAction
            chkSingleAction.IsChecked = oQ.SaveAsSingleAction
            chkStripEmailChain.IsChecked = oQ.StripEmailChain
            chkUseEmailDateForAttachments.IsChecked = oQ.ApplyEmailDateToAllAttachments
            chkGenerated.IsChecked = oQ.SetActionsGenerated
            chkDelemail.IsChecked = oQ.ShouldDeleteEmail
        Else
            chkComplete.IsChecked = SetComplete
            chkSingleAction.IsChecked = SingleAction
            chkStripEmailChain.IsChecked = StripEmailChain
            chkUseEmailDateForAttachments.IsChecked = ApplyEmailDateToAllAttachments
            chkGenerated.IsChecked = SetGenerated
            chkDelemail.IsChecked = DeleteMailAfterSaving
        End If
        ' These two checkboxes, the date and the description always come from the properties, even
        ' when oQ is set.
        chkRetain.IsChecked = RetainSelection
        chkUseFileDate.IsChecked = UseFileDate
        ' Makes the case labels read their bound values again now that the caller has set them.
        lblCaseCode.GetBindingExpression(TextBlock.TextProperty).UpdateTarget()
        lblCaseDesc.GetBindingExpression(TextBlock.TextProperty).UpdateTarget()
        txtDiaryDescription.Text = DiaryDescription
        ' An unset SelectedDate is Date.MinValue, so that case shows today.
        dpDiaryDate.SelectedDate = If(SelectedDate = Date.MinValue, Date.Today, SelectedDate)

        lvDocuments.ItemsSource = New List(Of AttachmentEntry)(colAttachments)

        ' The tree data is fetched right away, but ReloadTreeview waits 100 ms on
        ' tmrLoadDocFolders, so it runs after Loaded returns. It then pulls the data back through
        ' dfControl_GetTreeView.
        If mbUseDocFolders Then
            RaiseEvent GetDocFolderTree(CaseCode, moDocFolders)
            tmrLoadDocFolders = New System.Windows.Forms.Timer
            tmrLoadDocFolders.Interval = 100
            tmrLoadDocFolders.Start()
        Else
            dfControl.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' DataContext is read late-bound; any failure, such as a sender without one, is ignored and no
    ''' preview is queued.
    ''' </summary>
    Private Sub PreviewClick(sender As Object, e As RoutedEventArgs)
        Try
            Dim oAttachmentEntry As AttachmentEntry = sender.DataContext
            SubmitPreview(oAttachmentEntry.FilePath)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Only the first selected item is previewed; an empty selection leaves the current preview in
    ''' place.
    ''' </summary>
    Private Sub lvDocuments_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lvDocuments.SelectionChanged

        Dim oAttachmentEntry As AttachmentEntry = Nothing
        If lvDocuments Is Nothing Then Exit Sub
        If lvDocuments.SelectedItems Is Nothing Then Exit Sub
        If lvDocuments.SelectedItems.Count = 0 Then Exit Sub
        Try
            oAttachmentEntry = lvDocuments.SelectedItems(0)
        Catch ex As Exception
            Exit Sub
        End Try
        Try
            SubmitPreview(oAttachmentEntry.FilePath)
        Catch ex As Exception
            Exit Sub
        End Try


    End Sub
    ''' <summary>
    ''' Debounces previews. Each call drops the pending timer and starts a new 500 ms one. For
    ''' example, clicking file A and then file B 300 ms later shows only B, 500 ms after the second
    ''' click. Either way, msPreviewDoc ends up equal to sPreviewdoc.
    ''' </summary>
    Private Sub SubmitPreview(sPreviewdoc As String)

        If Not msPreviewDoc = sPreviewdoc Then
            msPreviewDoc = sPreviewdoc
        End If

        If Not tmrSelectionChanged Is Nothing Then
            tmrSelectionChanged.Enabled = False
            tmrSelectionChanged = Nothing
        End If
        tmrSelectionChanged = New System.Windows.Forms.Timer
        tmrSelectionChanged.Interval = 500
        tmrSelectionChanged.Enabled = True
        tmrSelectionChanged.Start()

    End Sub
    ''' <summary>
    ''' One-shot: the timer is cleared before previewing. The type is the extension without its dot,
    ''' upper-cased, so "report.pdf" gives "PDF" and a file with no extension gives "".
    ''' </summary>
    Private Sub tmrSelectionChanged_Tick(sender As Object, e As EventArgs) Handles tmrSelectionChanged.Tick
        tmrSelectionChanged.Stop()
        tmrSelectionChanged.Enabled = False
        tmrSelectionChanged = Nothing

        pvPreview.PreviewFile("foo", msPreviewDoc, IO.Path.GetExtension(msPreviewDoc).Replace(".", "").ToUpper, "", 0)

    End Sub
    ''' <summary>
    ''' Shows or hides the options panel.
    ''' </summary>
    Private Sub btnExpand_Click(sender As Object, e As RoutedEventArgs) Handles btnExpand.Click
        If grdOptions.Visibility = Windows.Visibility.Collapsed Then
            grdOptions.Visibility = Windows.Visibility.Visible
        Else
            grdOptions.Visibility = Windows.Visibility.Collapsed
        End If

    End Sub

    ''' <summary>
    ''' The width properties depend on ActualWidth, so they are applied again on every resize. For
    ''' example, shrinking from 1200 to 900 px switches the right column to a fixed 298 px.
    ''' </summary>
    Private Sub frmSelectDocumentsToAssign_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        gMain.ColumnDefinitions(0).Width = LeftGridWidth
        gMain.ColumnDefinitions(1).Width = RightGridWidth
    End Sub
    ''' <summary>
    ''' Ignores its arguments and returns the dataset fetched in Loaded, which is Nothing if no
    ''' GetDocFolderTree handler filled it.
    ''' </summary>
    Private Sub dfControl_GetTreeView(MaintenanceMode As DocFolderMaintenanceMode, sKey As String, iFolderID As Integer, ByRef oDS As DataSet) Handles dfControl.GetTreeView

        oDS = moDocFolders

    End Sub
    ''' <summary>
    ''' One-shot: the timer is stopped and cleared before the reload, so it does not repeat every
    ''' 100 ms.
    ''' </summary>
    Private Sub tmrLoadDocFolders_Tick(sender As Object, e As EventArgs) Handles tmrLoadDocFolders.Tick
        If Not tmrLoadDocFolders Is Nothing Then
            tmrLoadDocFolders.Stop()
            tmrLoadDocFolders.Enabled = False
            tmrLoadDocFolders = Nothing
        End If
        dfControl.ReloadTreeview()
    End Sub

    Private Sub dfControl_MultiSelectChanged() Handles dfControl.MultiSelectChanged
        moMultiSelectDocFolders = dfControl.MultiSelect
    End Sub
    ''' <summary>
    ''' After 15 minutes idle, the current choices are submitted just as if OK had been pressed.
    ''' </summary>
    Private Sub mtIdleDialog_Tick(sender As Object, e As EventArgs) Handles mtIdleDialog.Tick
        DoOKClick()
    End Sub
    Private Sub pvPreview_ShowNextDocument()

    End Sub
    ''' <summary>
    ''' Only in send mode. When the clicked row is the main mail file, the warning is opened 100 ms
    ''' later from a timer, after this click handler has returned. The row's Selected state is not
    ''' checked, so both ticking and unticking schedule it.
    ''' </summary>
    Private Sub UncheckAttachmentClicked(sender As Object, e As RoutedEventArgs)
        If mbForSend = False Then
            Exit Sub
        End If

        Dim Selection As AttachmentEntry = Nothing
        Try
            Selection = TryCast(sender.datacontext, AttachmentEntry)
        Catch ex As Exception

        End Try

        If Selection Is Nothing Then
            Exit Sub
        End If
        If (Selection.IsMainMailFile) Then
            ' An earlier warning timer still pending is stopped and disposed, so a quick double
            ' click queues only one warning.
            If Not mtMainMailItemDeselected Is Nothing Then
                Try
                    mtMainMailItemDeselected.Stop()
                Catch ex As Exception

                End Try
                Try
                    mtMainMailItemDeselected.Dispose()
                Catch ex As Exception

                End Try

            End If
            mtMainMailItemDeselected = New System.Windows.Forms.Timer
            mtMainMailItemDeselected.Interval = 100
            mtMainMailItemDeselected.Start()
        End If
    End Sub
    ''' <summary>
    ''' Stopped and disposed on the first tick, so the warning shows at most once per click.
    ''' </summary>
    Private Sub mtMainMailItemDeselected_Tick(sender As Object, e As EventArgs) Handles mtMainMailItemDeselected.Tick

        Try
            mtMainMailItemDeselected.Stop()
        Catch ex As Exception

        End Try
        Try
            mtMainMailItemDeselected.Dispose()
        Catch ex As Exception

        End Try

        ' Once the user confirms the message, the "True" flag suppresses the warning for good.
        Dim RegKey As Microsoft.Win32.RegistryKey = GetKHOUTLRegistryKey()
        If RegKey.GetValue("SendWithOptionsDeselectReadAndUnderstood", "False") = "True" Then
            Exit Sub
        End If

        Dim CancelWindow As frmDeselectMainEmailMessage = Nothing
        CancelWindow = New frmDeselectMainEmailMessage
        CancelWindow.Owner = Window.GetWindow(Me)
        CancelWindow.ShowDialog()
        If (CancelWindow.ReadAndUnderstood) Then
            RegKey.SetValue("SendWithOptionsDeselectReadAndUnderstood", "True")
            RegKey.SetValue("SendWithOptionsDeselectReadAndUnderstoodDate", DateTime.Now.ToString("yyyy-MM-dd"))
            DoAskToLog(TypeName(Window.GetWindow(Me)), "User checked Read and Understook message on Deselecting Main Email Document", Nothing)
        End If
        CancelWindow = Nothing
    End Sub
    ''' <summary>
    ''' Saves the fit-to-width flag every time, but saves the zoom factor only when it is nonzero,
    ''' so a zero leaves the previously stored factor in place.
    ''' </summary>
    Private Sub PDFZoomSettingChanged()
        Dim oReg As Microsoft.Win32.RegistryKey
        oReg = Globals.GetKHOUTLRegistryKey
        oReg.SetValue("frmSelectDocumentsToAssignZoomFit", pvPreview.PDFFitToWidth.ToString)
        If pvPreview.PDFZoomFactor <> 0 Then
            oReg.SetValue("frmSelectDocumentsToAssignZoomFactor", pvPreview.PDFZoomFactor.ToString)
        End If
    End Sub
    ''' <summary>
    ''' Fit-to-width is the default. When fit is off, the stored factor is applied, defaulting to
    ''' 100; a zero or unreadable factor falls back to fit.
    ''' </summary>
    Private Sub SetPreviewPDFZoom()
        Dim oReg As Microsoft.Win32.RegistryKey
        oReg = Globals.GetKHOUTLRegistryKey
        Dim bFit As Boolean
        bFit = True
        Try

            ' A failed parse sets bFit to False without touching the previewer. For example, a
            ' stored "maybe" leads on to reading the zoom factor below.
            If Boolean.TryParse(oReg.GetValue("frmSelectDocumentsToAssignZoomFit", "True"), bFit) Then
                pvPreview.PDFFitToWidth = bFit

            End If
        Catch ex As Exception
            bFit = True
            pvPreview.PDFFitToWidth = bFit
        End Try

        If Not bFit Then
            Dim dZoom As Double = 100
            Try
                If Double.TryParse(oReg.GetValue("frmSelectDocumentsToAssignZoomFactor", "100"), dZoom) Then

                    If dZoom <> 0 Then
                        pvPreview.PDFZoomFactor = dZoom
                    Else
                        pvPreview.PDFFitToWidth = True
                    End If
                Else
                    pvPreview.PDFFitToWidth = True
                End If
            Catch ex As Exception
                pvPreview.PDFFitToWidth = True
            End Try
        End If
        ' Subscribing only after the saved values are applied means any change events raised while
        ' applying them are not written back to the registry.
        AddHandler pvPreview.PDFZoomSettingChanged, AddressOf PDFZoomSettingChanged
    End Sub
End Class
