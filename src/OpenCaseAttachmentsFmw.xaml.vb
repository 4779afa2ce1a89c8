' Backs a WPF dialog that lists a case's attachments, narrows them with class and type filter
' popups, a text search, an email-exclusion combo, a column sort code and an optional
' document-folder tree, and previews the row the user selects. No filtering or sorting happens
' here. Each control only updates Search, EmailExclusions, msSorting (exposed as Sorting) or the
' folder behind DocFolderID, then raises CriteriaChanged. The rows shown are whatever
' colAttachments holds when UpdateContent or a folder change rebinds the list. Selection changes
' go through SubmitPreview, which restarts a 500 ms Windows Forms timer whose Tick draws the
' preview, so a burst of clicks yields one preview. Opening raises StartOpeningDocuments, then one
' OpenDocument per selected row, and closes the window; maximized state, folder pin and PDF zoom
' persist as registry values.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Data
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports KHNetworkSecurity
Imports KHPreviewControl

Imports Microsoft.Win32

Partial Public Class OpenCaseAttachmentsFmw

#Region "constructor"

    ''' <summary>
    ''' DateTime.Now ticks taken first thing in the constructor. Closed subtracts this from the
    ''' close time to log dialogs left open for more than two minutes.
    ''' </summary>
    Private mnDialogLoaded As Long

    ''' <summary>
    ''' Read only in Loaded, so it must be set before the window is shown to have any effect.
    ''' </summary>
    Private mbUseDocFolders As Boolean

    ''' <summary>
    ''' One-shot 100 ms timer created by ShowFolders. Its Tick reloads the folder tree from the
    ''' message loop, after ShowFolders has made the tree container visible and fetched
    ''' moDocFolders.
    ''' </summary>
    Private WithEvents tmrLoadDocFolders As System.Windows.Forms.Timer
    ''' <summary>
    ''' Filled through the ByRef argument of GetDocFolderTree in ShowFolders and returned to
    ''' dfControl from its GetTreeView event. It stays Nothing until ShowFolders has run.
    ''' </summary>
    Private moDocFolders As DataSet = Nothing

#End Region


#Region "properties"

    ''' <summary>
    ''' Only OpenDocuments sets this, to True, just before Close; closing the window any other way
    ''' leaves whatever value the caller gave it, False by default.
    ''' </summary>
    Public Property Cancelled As Boolean
    ''' <summary>
    ''' Bound by UpdateContent and walked by ProcessClassFilter and the Clear button. It must not be
    ''' Nothing when a class popup is closed, since For Each over Nothing throws.
    ''' </summary>
    Public Property colDocumentClasses As List(Of DocumentClass)
    ''' <summary>
    ''' Must be assigned before the window loads, because Loaded calls ProcessTypeFilter, which
    ''' enumerates it.
    ''' </summary>
    Public Property colDocumentTypes As List(Of CaseDocumentType)
    Public Property colAttachments As List(Of CaseAttachment)
    Public Property CaseRef As String = ""
    Public Property CaseDesc As String = ""
    ''' <summary>
    ''' Set only from the email combo: "" for index 0, "O" for index 1, "A" for index 2, and "" for
    ''' anything else including no selection (-1).
    ''' </summary>
    Public Property EmailExclusions As String = ""
    ''' <summary>
    ''' Changes only on Go, Enter, Escape, Clear, or Delete that leaves the box empty; typing alone
    ''' does not update it or raise CriteriaChanged.
    ''' </summary>
    Public Property Search As String = ""

    ''' <summary>
    ''' Sort code: "0" is unsorted; each column has an odd code shown with its up button and the
    ''' next even code with its down button: 1/2 type, 3/4 class, 5/6 document, 7/8 date, 9/10
    ''' entered.
    ''' </summary>
    Private msSorting As String = "0"

    Public Property oMailItem As Object
    Public Property ConvertToPDF As Boolean
    Public Property IncludeTrackChanges As Boolean

    ''' <summary>
    ''' Raised by every filter, search, sort, exclusion and folder change, and once during Loaded
    ''' through ProcessTypeFilter. It carries no arguments, so handlers read the public properties.
    ''' </summary>
    Public Event CriteriaChanged()

    ''' <summary>
    ''' The handler must assign oDS; ShowFolders passes moDocFolders here, so whatever the handler
    ''' assigns becomes the cached folder data.
    ''' </summary>
    Public Event GetDocFolderTree(ByVal sMatter As String, ByRef oDS As DataSet)

    ''' <summary>
    ''' Raised for each newly selected row, with its TrackReference, before that row is submitted
    ''' for preview.
    ''' </summary>
    Public Event DocPreview(ByVal nTrackReference As Integer)

    ''' <summary>
    ''' The selected folder's id, or 0 when the tree has no selection.
    ''' </summary>
    Public ReadOnly Property DocFolderID As Integer
        Get
            If dfControl.SelectedFolder Is Nothing Then
                Return 0
            Else
                Return dfControl.SelectedFolder.id
            End If
        End Get
    End Property

    Public Property msTempFolder As String

    Public Property InspectorObj As Object = Nothing
    Public Event StartOpeningDocuments()

    ''' <summary>
    ''' Raised once per selected row by OpenDocuments, after StartOpeningDocuments.
    ''' </summary>
    Public Event OpenDocument(ByVal oDocument As DocumentToOpen)

    ''' <summary>
    ''' Original file path of the last submission; the preview Tick falls back to it when the UNC
    ''' path does not exist.
    ''' </summary>
    Private msPreviewDoc As String = ""
    ''' <summary>
    ''' UNC path of the last submission, tried first by the Tick; the value "about:blank" means
    ''' nothing should be previewed.
    ''' </summary>
    Private msPreviewUNC As String = ""
    Private msPreviewTemp As String
    ''' <summary>
    ''' When nonzero, the Tick previews the UNC path directly without checking that the file exists.
    ''' </summary>
    Private mnPreviewTrackReference As Integer = 0

    ''' <summary>
    ''' Debounce timer for the preview; Nothing means no preview is pending. Setting this WithEvents
    ''' field to Nothing also detaches its Tick handler, which is how the many cancel blocks below
    ''' keep a stale preview from firing after the list or criteria change.
    ''' </summary>
    Private WithEvents tmrSelectionChanged As System.Windows.Forms.Timer

#End Region
    ''' <summary>
    ''' Alias for cbEmails, assigned in Loaded; the SelectionChanged handler is attached by that
    ''' assignment, so combo changes made before Loaded raise nothing.
    ''' </summary>
    Private WithEvents oEmailExclusions As ComboBox

    ''' <summary>
    ''' Starts empty so Closing always has a dictionary to pass. The constructor replaces it with a
    ''' snapshot when protected mode is on.
    ''' </summary>
    Private moPreviouslyLoadedAdobes As Dictionary(Of Integer, System.Diagnostics.Process) = New Dictionary(Of Integer, System.Diagnostics.Process)

    ''' <summary>
    ''' Consulted only in Loaded, which shows or collapses the folder grid from it.
    ''' </summary>
    Public Property UseDocFolders As Boolean
        Get
            Return mbUseDocFolders
        End Get
        Set(value As Boolean)
            mbUseDocFolders = value
        End Set
    End Property

#Region "window events"

    ''' <summary>
    ''' Each activation re-reads the stored zoom, so values saved to the registry while this window
    ''' was inactive are applied.
    ''' </summary>
    Private Sub OpenCaseAttachmentsFmw_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        SetPreviewPDFZoom()
    End Sub

    Private Sub OpenCaseAttachmentsFmw_Closed(sender As Object, e As EventArgs) Handles Me.Closed

        ' Ticks are 100 ns units. For example, a dialog open 150 seconds gives TotalMinutes 2.5,
        ' which is over 2 and is logged as "Dialog ignored for 2.5 minutes"; one open 119 seconds
        ' is not logged.
        Dim lngTicks As Long = DateTime.Now.Ticks
        Dim oTimeDifference As TimeSpan = New TimeSpan(lngTicks - mnDialogLoaded)

        If oTimeDifference.TotalMinutes > 2 Then
            DoAskToLog(TypeName(Me), "Dialog ignored for " & oTimeDifference.TotalMinutes.ToString & " minutes", Nothing)
        End If

    End Sub

    ''' <summary>
    ''' The window state is saved for the next Loaded. The preview is blanked before close, and
    ''' DoEvents pumps pending Windows Forms messages so the clear is processed before the window
    ''' goes; with protected mode on, the readers the preview started are then ended.
    ''' </summary>
    Private Sub OpenCaseAttachmentsFmw_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        SaveWindowState()
        msPreviewTemp = "about:blank"
        pvPreview.Clear()
        System.Windows.Forms.Application.DoEvents()
        If IsAdobeProtectedModeEnabled Then KillAdobeProcesses(moPreviouslyLoadedAdobes)
    End Sub

    Private Sub OpenCaseAttachmentsFmw_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        ' A missing maximized value reads as "no", and only the exact string "yes" maximizes; the
        ' window size itself is not restored.
        Dim oReg As RegistryKey = GetKHOUTLRegistryKey()

        'maximize window?
        If oReg.GetValue("OpenCaseAttachments_maximized", "no") = "yes" Then
            WindowState = WindowState.Maximized
        End If

        lblCaseCode.Text = CaseRef
        lblCaseDesc.Text = CaseDesc

        ' Binds the three lists, then ProcessTypeFilter sets the type filter button and raises the
        ' first CriteriaChanged of the dialog's life.
        UpdateContent()
        ProcessTypeFilter()

        oEmailExclusions = cbEmails

        ' Without doc folders the whole folder column is collapsed and its timer and tree are
        ' never used.
        If mbUseDocFolders Then

            gDocFolderGrid.Visibility = Visibility.Visible

            'Does user have folder view pinned on (default=OFF)
            If oReg.GetValue("OpenCaseAttachments_folderpin", "off") = "on" Then
                gFoldersPinOn.Visibility = Visibility.Visible
                gFoldersPinOff.Visibility = Visibility.Collapsed
                'If TreeView is displayed and Pinned, then show tree
                ShowFolders()
            End If
        Else
            gDocFolderGrid.Visibility = Visibility.Collapsed
        End If

    End Sub

    ''' <summary>
    ''' The timer is stopped and released first, so this runs once per ShowFolders. The current
    ''' folder id is kept across ReloadTreeview: folder 12 selected before the reload is reselected
    ''' after it, and 0 is passed when nothing was selected.
    ''' </summary>
    Private Sub tmrLoadDocFolders_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrLoadDocFolders.Tick

        If tmrLoadDocFolders IsNot Nothing Then
            tmrLoadDocFolders.Stop()
            tmrLoadDocFolders.Enabled = False
            tmrLoadDocFolders = Nothing
        End If

        Dim lngDocFolderID As Integer = 0
        If dfControl.SelectedFolder Is Nothing Then
            lngDocFolderID = 0
        Else
            lngDocFolderID = dfControl.SelectedFolder.id
        End If

        dfControl.ReloadTreeview()
        dfControl.SelectFolderId(lngDocFolderID)

    End Sub

    ''' <summary>
    ''' Only the maximized flag is stored, as "yes" or "no"; the pin and zoom are written elsewhere
    ''' as they change.
    ''' </summary>
    Private Sub SaveWindowState()
        Dim oReg As RegistryKey = GetKHOUTLRegistryKey()
        If WindowState = WindowState.Maximized Then
            oReg.SetValue("OpenCaseAttachments_maximized", "yes", RegistryValueKind.String)
        Else
            oReg.SetValue("OpenCaseAttachments_maximized", "no", RegistryValueKind.String)
        End If
    End Sub

#End Region

#Region "content-related"

    ''' <summary>
    ''' Public so outside code can rebind the three lists after replacing the collections. Assigning
    ''' the same list instance again does not make WPF refresh it.
    ''' </summary>
    Public Sub UpdateContent()

        lvClassFilter.ItemsSource = colDocumentClasses
        lvTypeFilter.ItemsSource = colDocumentTypes
        lvCaseDocuments.ItemsSource = colAttachments

    End Sub

#End Region

#Region "filter window events"

    ''' <summary>
    ''' A press anywhere on the window closes any open filter popup and commits it. The filter
    ''' buttons mark their own MouseDown handled so this does not fire for them.
    ''' </summary>
    Private Sub OpenCaseAttachmentsFmw_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseDown
        LeavePopups()
    End Sub

    ''' <summary>
    ''' Resizing or moving the window also closes the popups, since a WPF Popup does not move with
    ''' its owner.
    ''' </summary>
    Private Sub OpenCaseAttachmentsFmw_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        LeavePopups()
    End Sub

    Private Sub OpenCaseAttachmentsFmw_LocationChanged(sender As Object, e As EventArgs) Handles Me.LocationChanged
        LeavePopups()
    End Sub

#End Region

#Region "filter and sort"
    ''' <summary>
    ''' Closing a popup commits its filter, because ProcessClassFilter and ProcessTypeFilter raise
    ''' CriteriaChanged. This runs on window mouse-down, resize and move and on the date and entered
    ''' header clicks, and it also cancels any pending preview.
    ''' </summary>
    Public Sub LeavePopups()
        'a good a place as any to stop the preview timer
        Try
            ' Each step is guarded on its own, so a failing Stop still leaves Enabled cleared. The
            ' field is set to Nothing whether or not the timer existed. The same cancel block
            ' opens most handlers below.
            If Me.tmrSelectionChanged IsNot Nothing Then
                Try
                    Me.tmrSelectionChanged.Stop()
                Catch ex As Exception

                End Try
                Try
                    Me.tmrSelectionChanged.Enabled = False
                Catch ex As Exception

                End Try
            End If
            Me.tmrSelectionChanged = Nothing
        Catch ex As Exception

        End Try

        ' Only an open popup is processed, so this raises CriteriaChanged at most twice and not at
        ' all when both popups are closed.
        If poClass.IsOpen Then
            poClass.IsOpen = False
            ProcessClassFilter()
        End If
        If poType.IsOpen Then
            poType.IsOpen = False
            ProcessTypeFilter()
        End If
    End Sub

    ''' <summary>
    ''' sCaseLabel replaces every "Case" in the selected-case text and the title, matching case, so
    ''' a label of "Matter" turns "Case" into "Matter" while "case" is left as it is.
    ''' </summary>
    Public Sub New(sCaseLabel As String,
                   bFileSharingEnabled As Boolean)

        ' Captured before InitializeComponent, so the two-minute check in Closed also counts the
        ' time spent building the window.
        mnDialogLoaded = System.DateTime.Now.Ticks

        ' This call is required by the designer.
        InitializeComponent()

        ' Assigned before SetPreviewPDFZoom runs and before any preview is requested.
        PreviewControl.AdobePreviewer = GetAdobeViewer()

        ' Add any initialization after the InitializeComponent() call.
        tbSelectedCase.Text = tbSelectedCase.Text.Replace("Case", sCaseLabel)
        Title = Title.Replace("Case", sCaseLabel)

        ' Forwarded to the folder tree only; this class does not read it again.
        dfControl.FileSharingEnabled = bFileSharingEnabled

        ' The snapshot is taken before this dialog has previewed anything, so it holds only reader
        ' processes that were already running.
        If IsAdobeProtectedModeEnabled Then
            'If user does not have Adobe protected mode enabled - 
            ' this means any adobe instances open will have protected mode disabled
            ' At all times.
            'If protected mode enabled as per default - then body opens preiveiwer,
            ' subject to use closing preview of same preview (and the document is opened in another instance of adobe).
            ' So we ensure that we keep a track of any adobe instances previously open - to stop accidental closure
            ' of active instances thereof. 
            moPreviouslyLoadedAdobes = MyCurrentAdobeProcesses
        End If

        ' Applies the stored fit-to-width or zoom to the preview control and attaches the handler
        ' that saves later changes.
        SetPreviewPDFZoom()
    End Sub

    ''' <summary>
    ''' The class filter counts as active when any class is Selected; an empty list counts as
    ''' unfiltered. The plain and "filtered" buttons swap visibility and share one Click handler.
    ''' CriteriaChanged is raised even when nothing changed.
    ''' </summary>
    Private Sub ProcessClassFilter()
        Dim blnFiltered As Boolean = False
        For Each oClass As DocumentClass In colDocumentClasses
            If oClass.Selected Then
                blnFiltered = True
            End If
        Next
        If blnFiltered Then
            btnFilterClass.Visibility = Visibility.Hidden
            btnFilteredClass.Visibility = Visibility.Visible
        Else
            btnFilteredClass.Visibility = Visibility.Hidden
            btnFilterClass.Visibility = Visibility.Visible
        End If
        RaiseEvent CriteriaChanged()
    End Sub

    ''' <summary>
    ''' Same rule as ProcessClassFilter, applied to the document types and their pair of buttons.
    ''' </summary>
    Private Sub ProcessTypeFilter()

        Dim blnFiltered As Boolean = False
        For Each oType As CaseDocumentType In colDocumentTypes
            If oType.Selected Then
                blnFiltered = True
            End If
        Next
        If blnFiltered Then
            btnFilterType.Visibility = Visibility.Hidden
            btnFilteredType.Visibility = Visibility.Visible
        Else
            btnFilteredType.Visibility = Visibility.Hidden
            btnFilterType.Visibility = Visibility.Visible
        End If
        RaiseEvent CriteriaChanged()
    End Sub

    ''' <summary>
    ''' The type popup is closed and committed first, so only one popup is ever open. The class
    ''' popup then toggles: opening commits nothing, and closing commits the class filter.
    ''' </summary>
    Private Sub btnFilterClass_Click(sender As Object, e As RoutedEventArgs) Handles btnFilterClass.Click, btnFilteredClass.Click

        Try
            If Me.tmrSelectionChanged IsNot Nothing Then
                Try
                    Me.tmrSelectionChanged.Stop()
                Catch ex As Exception

                End Try
                Try
                    Me.tmrSelectionChanged.Enabled = False
                Catch ex As Exception

                End Try
            End If
            Me.tmrSelectionChanged = Nothing
        Catch ex As Exception

        End Try

        If poType.IsOpen Then
            poType.IsOpen = False
            ProcessTypeFilter()
        End If

        If poClass.IsOpen Then
            poClass.IsOpen = False
            ProcessClassFilter()
        Else
            poClass.IsOpen = True
        End If

        ' Stops the Click from routing further up the tree.
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Mirror of the class button: closes and commits the class popup, then toggles the type popup.
    ''' </summary>
    Private Sub btnFilterType_Click(sender As Object, e As RoutedEventArgs) Handles btnFilterType.Click, btnFilteredType.Click

        Try
            If Me.tmrSelectionChanged IsNot Nothing Then
                Try
                    Me.tmrSelectionChanged.Stop()
                Catch ex As Exception

                End Try
                Try
                    Me.tmrSelectionChanged.Enabled = False
                Catch ex As Exception

                End Try
            End If
            Me.tmrSelectionChanged = Nothing
        Catch ex As Exception

        End Try

        If poClass.IsOpen Then
            poClass.IsOpen = False
            ProcessClassFilter()
        End If

        If poType.IsOpen Then
            poType.IsOpen = False
            ProcessTypeFilter()
        Else
            poType.IsOpen = True
        End If

        e.Handled = True
    End Sub

    ''' <summary>
    ''' Commits the typed text as the search, replacing any earlier value.
    ''' </summary>
    Private Sub btnGoSearch_Click(sender As Object, e As RoutedEventArgs) Handles btnGoSearch.Click

        Try
            If Me.tmrSelectionChanged IsNot Nothing Then
                Try
                    Me.tmrSelectionChanged.Stop()
                Catch ex As Exception

                End Try
                Try
                    Me.tmrSelectionChanged.Enabled = False
                Catch ex As Exception

                End Try
            End If
            Me.tmrSelectionChanged = Nothing
        Catch ex As Exception

        End Try

        Search = txtSearch.Text
        RaiseEvent CriteriaChanged()
    End Sub

    ''' <summary>
    ''' Resets the search and every class and type selection. The ItemsSource of each filter list is
    ''' set to Nothing and back so the lists re-read the Selected flags just changed.
    ''' CriteriaChanged is raised twice: once by ProcessTypeFilter and once at the end.
    ''' </summary>
    Private Sub btnClearSearch_Click(sender As Object, e As RoutedEventArgs) Handles btnClearSearch.Click

        Try
            If Me.tmrSelectionChanged IsNot Nothing Then
                Try
                    Me.tmrSelectionChanged.Stop()
                Catch ex As Exception

                End Try
                Try
                    Me.tmrSelectionChanged.Enabled = False
                Catch ex As Exception

                End Try
            End If
            Me.tmrSelectionChanged = Nothing
        Catch ex As Exception

        End Try

        txtSearch.Text = ""
        Search = ""
        For Each oClass As DocumentClass In colDocumentClasses
            oClass.Selected = False
        Next

        For Each oType As CaseDocumentType In colDocumentTypes
            oType.Selected = False
        Next

        lvTypeFilter.ItemsSource = Nothing
        lvTypeFilter.ItemsSource = colDocumentTypes
        ProcessTypeFilter()

        lvClassFilter.ItemsSource = Nothing
        lvClassFilter.ItemsSource = colDocumentClasses

        ' The class buttons are set directly rather than through ProcessClassFilter, which avoids
        ' a third CriteriaChanged.
        btnFilteredType.Visibility = Visibility.Hidden
        btnFilterType.Visibility = Visibility.Visible
        btnFilteredClass.Visibility = Visibility.Hidden
        btnFilterClass.Visibility = Visibility.Visible
        RaiseEvent CriteriaChanged()
    End Sub

    ''' <summary>
    ''' Enter applies the box text, Escape clears box and search, and Delete clears the search only
    ''' if the box is already empty. Because this is KeyUp, the deletion has already happened:
    ''' select all of "ab", press Delete, and the box reads "" here. Backspace is not handled.
    ''' </summary>
    Private Sub txtSearch_KeyUp(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles txtSearch.KeyUp
        If e.Key = Key.Enter Then
            Try
                If Me.tmrSelectionChanged IsNot Nothing Then
                    Try
                        Me.tmrSelectionChanged.Stop()
                    Catch ex As Exception

                    End Try
                    Try
                        Me.tmrSelectionChanged.Enabled = False
                    Catch ex As Exception

                    End Try
                End If
                Me.tmrSelectionChanged = Nothing
            Catch ex As Exception

            End Try

            Search = txtSearch.Text
            RaiseEvent CriteriaChanged()

        ElseIf e.Key = Key.Escape Then
            Try
                If Me.tmrSelectionChanged IsNot Nothing Then
                    Try
                        Me.tmrSelectionChanged.Stop()
                    Catch ex As Exception

                    End Try
                    Try
                        Me.tmrSelectionChanged.Enabled = False
                    Catch ex As Exception

                    End Try
                End If
                Me.tmrSelectionChanged = Nothing
            Catch ex As Exception

            End Try

            txtSearch.Text = ""
            Search = ""
            RaiseEvent CriteriaChanged()
        ElseIf e.Key = Key.Delete Then

            Try
                If Me.tmrSelectionChanged IsNot Nothing Then
                    Try
                        Me.tmrSelectionChanged.Stop()
                    Catch ex As Exception

                    End Try
                    Try
                        Me.tmrSelectionChanged.Enabled = False
                    Catch ex As Exception

                    End Try
                End If
                Me.tmrSelectionChanged = Nothing
            Catch ex As Exception

            End Try

            If txtSearch.Text = "" Then
                Search = ""
                RaiseEvent CriteriaChanged()
            End If
        End If

    End Sub

    Private Sub btnOpen_Click(sender As Object, e As RoutedEventArgs) Handles btnOpen.Click
        OpenDocuments()
    End Sub

    ''' <summary>
    ''' Reached from the Open button and from a double click on a row.
    ''' </summary>
    Private Sub OpenDocuments()

        Try
            If Me.tmrSelectionChanged IsNot Nothing Then
                Try
                    Me.tmrSelectionChanged.Stop()
                Catch ex As Exception

                End Try
                Try
                    Me.tmrSelectionChanged.Enabled = False
                Catch ex As Exception

                End Try
            End If
            Me.tmrSelectionChanged = Nothing
        Catch ex As Exception

        End Try

        ' Raised before the loop, even when no rows are selected.
        RaiseEvent StartOpeningDocuments()

        Try
            Dim lngDocFolderID As Integer = 0

            If dfControl IsNot Nothing Then
                If dfControl.SelectedFolder IsNot Nothing Then
                    If dfControl.SelectedFolder.id Then
                        lngDocFolderID = dfControl.SelectedFolder.id
                    End If
                End If
            End If

            ' One OpenDocument event is raised per selected item, in SelectedItems order. An
            ' exception on one item, such as a TrackReference that CInt cannot convert, is logged
            ' and the remaining items are still opened.
            For Each oatt As CaseAttachment In lvCaseDocuments.SelectedItems
                Try
                    Dim oDocToOpen As New DocumentToOpen
                    With oDocToOpen
                        .sDocument = oatt.UNCFilePath
                        .nTrackReference = CInt(oatt.TrackReference)
                        ' Version 0 is sent for every document.
                        .nVersion = 0
                    End With

                    RaiseEvent OpenDocument(oDocToOpen)
                Catch ex As Exception
                    DoAskToLog(TypeName(Me), "Could not open " & oatt.UNCFilePath, ex)
                End Try
            Next
        Catch ex As Exception

        End Try

        Try
            ' Clearing the selection fires SelectionChanged, and DoSelectionChanged then submits
            ' an "about:blank" preview and starts a fresh timer; the block below stops and
            ' disposes that timer before the window closes.
            lvCaseDocuments.SelectedItems.Clear()
        Catch ex As Exception

        End Try
        Try
            lvCaseDocuments.ItemsSource = Nothing
        Catch ex As Exception

        End Try

        If Me.tmrSelectionChanged IsNot Nothing Then
            Try
                Me.tmrSelectionChanged.Stop()
            Catch ex As Exception
            End Try
            Try
                Me.tmrSelectionChanged.Enabled = False
            Catch ex As Exception
            End Try
            Try
                Me.tmrSelectionChanged.Dispose()
            Catch ex As Exception

            End Try
            Me.tmrSelectionChanged = Nothing
        End If

        ' Set even though documents were opened; callers read this flag after the dialog closes.
        Cancelled = True
        Me.Close()

    End Sub

#End Region

#Region "document list"

    ''' <summary>
    ''' Records the four values the preview Tick will read and replaces any pending timer with a
    ''' fresh 500 ms one, so only the last submission in a burst is shown. For example, clicking row
    ''' A at 0 ms and row B at 300 ms discards A's timer, and B is previewed at about 800 ms.
    ''' </summary>
    Private Sub SubmitPreview(sPreviewdoc As String,
                              sPreviewUNC As String,
                              sPreviewTemp As String,
                              nPreviewTrackReference As Integer)

        Try
            If msPreviewDoc <> sPreviewdoc Then
                msPreviewDoc = sPreviewdoc
            End If
            If msPreviewUNC <> sPreviewUNC Then
                msPreviewUNC = sPreviewUNC
            End If
            If msPreviewTemp <> sPreviewTemp Then
                msPreviewTemp = sPreviewTemp
            End If
            If mnPreviewTrackReference <> nPreviewTrackReference Then
                mnPreviewTrackReference = nPreviewTrackReference
            End If

            If Me.tmrSelectionChanged IsNot Nothing Then
                Try
                    Me.tmrSelectionChanged.Stop()
                Catch ex As Exception
                End Try
                Try
                    Me.tmrSelectionChanged.Enabled = False
                Catch ex As Exception
                End Try
                Try
                    Me.tmrSelectionChanged = Nothing
                Catch ex As Exception
                End Try
            End If

        Catch ex As Exception
            ' If storing the values fails, no timer is started and the preview pane keeps what it
            ' showed.
            Exit Sub
        End Try

        Try
            ' Assigning to the WithEvents field attaches Tick to this new timer.
            Me.tmrSelectionChanged = New System.Windows.Forms.Timer
            Me.tmrSelectionChanged.Interval = 500
            Me.tmrSelectionChanged.Enabled = True
            Me.tmrSelectionChanged.Start()
        Catch ex As Exception
            ' On failure the half-made timer is stopped and dropped, so no preview fires.
            Try
                Me.tmrSelectionChanged.Stop()
            Catch ex2 As Exception
            End Try
            Try
                Me.tmrSelectionChanged.Enabled = False
            Catch ex2 As Exception
            End Try
            Try
                Me.tmrSelectionChanged = Nothing
            Catch ex2 As Exception
            End Try
        End Try

    End Sub

    ''' <summary>
    ''' The timer is disposed and cleared before previewing, so a slow preview cannot tick again. A
    ''' nonzero track reference previews the UNC path directly. With 0, an empty or "about:blank"
    ''' UNC shows nothing and leaves the pane as it was; otherwise the UNC path is used if
    ''' NetworkSecurity.FileExists finds it, and the original path if not.
    ''' </summary>
    Private Sub tmrSelectionChanged_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrSelectionChanged.Tick

        Try
            If Me.tmrSelectionChanged Is Nothing Then
                Exit Sub
            End If
            Me.tmrSelectionChanged.Stop()
            Me.tmrSelectionChanged.Enabled = False
            Me.tmrSelectionChanged.Dispose()
            Me.tmrSelectionChanged = Nothing
        Catch ex As Exception
            'nothing for now
            Exit Sub
        End Try

        Try
            ' An Integer used as a condition is True when nonzero. The file type passed on is the
            ' extension, without its dot, in upper case: "\\srv\docs\a.pdf" gives ".pdf" and then
            ' "PDF".
            If mnPreviewTrackReference Then
                pvPreview.PreviewFile("foo", msPreviewUNC, Path.GetExtension(msPreviewUNC).Replace(".", "").ToUpper, "", mnPreviewTrackReference)
            Else
                'use UNC path to ensure that whatever the original source, 
                ' if the path does not exist locally it should be extracted from the source

                'if the path is not valid, then only use the file path if it is not null
                If String.IsNullOrEmpty(msPreviewUNC) = False AndAlso msPreviewUNC.ToLower <> "about:blank" Then
                    'check UNC path
                    If NetworkSecurity.FileExists(msPreviewUNC) Then
                        pvPreview.PreviewFile("foo", msPreviewUNC, Path.GetExtension(msPreviewUNC).Replace(".", "").ToUpper, "", mnPreviewTrackReference)
                    Else
                        'try original file path
                        pvPreview.PreviewFile("foo", msPreviewDoc, Path.GetExtension(msPreviewDoc).Replace(".", "").ToUpper, "", mnPreviewTrackReference)
                    End If
                End If
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' A double click on a cell's TextBlock opens the selection. Any other source must have a
    ''' ListViewItem as its TemplatedParent. oRef is Object, so that property is late-bound: a
    ''' source without it throws, the exception is swallowed, oItem stays Nothing and the click is
    ''' ignored, as on the column headers.
    ''' </summary>
    Private Sub lvCaseDocuments_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles lvCaseDocuments.MouseDoubleClick
        Dim cItem As TextBlock = Nothing
        Dim oRef As Object = Nothing
        Dim oItem As ListViewItem = Nothing

        Try
            cItem = TryCast(e.OriginalSource, TextBlock)
        Catch ex As Exception

        End Try

        'If this is the case, then the user has clicked on the border of an item, rather than the item itself
        ' We need to get the ListViewItem
        If cItem Is Nothing Then
            Try
                oRef = e.OriginalSource
                oItem = TryCast(oRef.TemplatedParent, ListViewItem)
            Catch ex As Exception

            End Try
            If oItem Is Nothing Then
                'ignore heading double click
                Exit Sub
            End If
        End If

        OpenDocuments()
    End Sub

    ''' <summary>
    ''' Clicking in the list also closes and commits any open filter popup.
    ''' </summary>
    Private Sub lvCaseDocuments_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles lvCaseDocuments.MouseUp
        If poClass.IsOpen Then
            poClass.IsOpen = False
            ProcessClassFilter()
        End If
        If poType.IsOpen Then
            poType.IsOpen = False
            ProcessTypeFilter()
        End If
    End Sub

    Private Sub lvCaseDocuments_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lvCaseDocuments.SelectionChanged
        DoSelectionChanged()
    End Sub


    ''' <summary>
    ''' AlreadyClicked marks rows already previewed in the current selection, so extending a
    ''' multi-select previews only the newly added row. Select A: A is new, so DocPreview and a
    ''' submit run for A. Ctrl-click B: only B is new. Deselect B: nothing is new, so
    ''' SelectedItems(0), here A, is submitted again. An empty selection resets every flag and
    ''' submits "about:blank".
    ''' </summary>
    Private Sub DoSelectionChanged()
        Try
            If Me.tmrSelectionChanged IsNot Nothing Then
                Try
                    Me.tmrSelectionChanged.Stop()
                Catch ex As Exception
                End Try
                Try
                    Me.tmrSelectionChanged.Enabled = False
                Catch ex As Exception
                End Try
            End If
            Me.tmrSelectionChanged = Nothing
        Catch ex As Exception

        End Try

        If lvCaseDocuments.SelectedItems.Count = 0 Then
            For Each oItem As CaseAttachment In lvCaseDocuments.Items
                oItem.AlreadyClicked = False
            Next
            SubmitPreview("about:blank", "about:blank", "about:blank", 0)
            Exit Sub
        Else
            'Multiple items may be selected at once
            Try
                Dim blnDataLoaded As Boolean = False
                Dim oAtt As CaseAttachment

                blnDataLoaded = False

                For Each oAtt In lvCaseDocuments.SelectedItems
                    If Not oAtt.AlreadyClicked Then
                        blnDataLoaded = True
                        ' CInt throws on a TrackReference it cannot convert; the outer Catch then
                        ' ends the whole pass silently, leaving the flags partly updated.
                        RaiseEvent DocPreview(CInt(oAtt.TrackReference))
                        SubmitPreview(oAtt.FilePath, oAtt.UNCFilePath, oAtt.TempFilePath, CInt(oAtt.TrackReference))
                    End If
                    'mark it as clicked
                    oAtt.AlreadyClicked = True
                Next

                If Not blnDataLoaded Then
                    oAtt = lvCaseDocuments.SelectedItems(0)
                    SubmitPreview(oAtt.FilePath, oAtt.UNCFilePath, oAtt.TempFilePath, CInt(oAtt.TrackReference))
                End If

                ' The flags are reset to match exactly the current selection, so a row that was
                ' deselected is treated as new when it is selected again.
                For Each oAtt In lvCaseDocuments.Items
                    oAtt.AlreadyClicked = False
                Next
                For Each oAtt In lvCaseDocuments.SelectedItems
                    oAtt.AlreadyClicked = True
                Next

            Catch ex As Exception

            End Try

        End If
    End Sub

#End Region

#Region "column sorting"

    ''' <summary>
    ''' The type arrows are Collapsed, giving up their layout space, while the other arrows are
    ''' Hidden and keep theirs.
    ''' </summary>
    Private Sub HideAllSortButtons()
        btnSortTypeDown.Visibility = Visibility.Collapsed
        btnSortTypeUp.Visibility = Visibility.Collapsed
        btnSortDocumentDown.Visibility = Visibility.Hidden
        btnSortDocumentUp.Visibility = Visibility.Hidden
        btnSortClassDown.Visibility = Visibility.Hidden
        btnSortClassUp.Visibility = Visibility.Hidden
        btnSortDateDown.Visibility = Visibility.Hidden
        btnSortDateUp.Visibility = Visibility.Hidden
        btnSortEnteredDown.Visibility = Visibility.Hidden
        btnSortEnteredUp.Visibility = Visibility.Hidden
    End Sub

    ''' <summary>
    ''' Setting Sorting updates the arrows. The header click handlers write msSorting directly and
    ''' refresh the arrows themselves.
    ''' </summary>
    Public Property Sorting() As String
        Get
            Return msSorting
        End Get
        Set(value As String)
            msSorting = value
            SetSortButtonVisibility()
        End Set
    End Property

    ''' <summary>
    ''' Codes outside "0" to "10" leave every arrow hidden.
    ''' </summary>
    Private Sub SetSortButtonVisibility()

        HideAllSortButtons()

        Select Case msSorting
            Case "0"
                ' nothing selected
            Case "1"
                btnSortTypeUp.Visibility = Visibility.Visible
            Case "2"
                btnSortTypeDown.Visibility = Visibility.Visible
            Case "3"
                btnSortClassUp.Visibility = Visibility.Visible
            Case "4"
                btnSortClassDown.Visibility = Visibility.Visible
            Case "5"
                btnSortDocumentUp.Visibility = Visibility.Visible
            Case "6"
                btnSortDocumentDown.Visibility = Visibility.Visible
            Case "7"
                btnSortDateUp.Visibility = Visibility.Visible
            Case "8"
                btnSortDateDown.Visibility = Visibility.Visible
            Case "9"
                btnSortEnteredUp.Visibility = Visibility.Visible
            Case "10"
                btnSortEnteredDown.Visibility = Visibility.Visible
        End Select
    End Sub

    ''' <summary>
    ''' Cycles the type column: "1" goes to "2", "2" goes to "0", and any other code, including
    ''' another column's such as "7", goes to "1". The sort is left alone while the type popup is
    ''' open, but CriteriaChanged is raised either way.
    ''' </summary>
    Private Sub SortTypeClick(sender As Object, e As RoutedEventArgs)
        Try
            If Me.tmrSelectionChanged IsNot Nothing Then
                Try
                    Me.tmrSelectionChanged.Stop()
                Catch ex As Exception

                End Try
                Try
                    Me.tmrSelectionChanged.Enabled = False
                Catch ex As Exception

                End Try
            End If
            Me.tmrSelectionChanged = Nothing
        Catch ex As Exception

        End Try

        If Not poType.IsOpen Then
            Select Case msSorting
                Case "1"
                    msSorting = "2"
                Case "2"
                    msSorting = "0"
                Case Else
                    msSorting = "1"
            End Select
            SetSortButtonVisibility()
        End If

        RaiseEvent CriteriaChanged()
    End Sub

    ''' <summary>
    ''' Same cycle over "5" and "6"; there is no popup on this column, so the code always changes.
    ''' </summary>
    Private Sub SortDocumentClick(sender As Object, e As RoutedEventArgs)


        Try
            If Me.tmrSelectionChanged IsNot Nothing Then
                Try
                    Me.tmrSelectionChanged.Stop()
                Catch ex As Exception

                End Try
                Try
                    Me.tmrSelectionChanged.Enabled = False
                Catch ex As Exception

                End Try
            End If
            Me.tmrSelectionChanged = Nothing
        Catch ex As Exception

        End Try

        Select Case msSorting
            Case "5"
                msSorting = "6"
            Case "6"
                msSorting = "0"
            Case Else
                msSorting = "5"
        End Select
        SetSortButtonVisibility()

        RaiseEvent CriteriaChanged()
    End Sub

    ''' <summary>
    ''' Same cycle over "3" and "4", skipped while the class popup is open.
    ''' </summary>
    Private Sub SortClassClick(sender As Object, e As RoutedEventArgs)

        Try
            If Me.tmrSelectionChanged IsNot Nothing Then
                Try
                    Me.tmrSelectionChanged.Stop()
                Catch ex As Exception

                End Try
                Try
                    Me.tmrSelectionChanged.Enabled = False
                Catch ex As Exception

                End Try
            End If
            Me.tmrSelectionChanged = Nothing
        Catch ex As Exception

        End Try

        If Not poClass.IsOpen Then
            Select Case msSorting
                Case "3"
                    msSorting = "4"
                Case "4"
                    msSorting = "0"
                Case Else
                    msSorting = "3"
            End Select
            SetSortButtonVisibility()
        End If

        RaiseEvent CriteriaChanged()
    End Sub

    ''' <summary>
    ''' LeavePopups has just closed the class popup, so the check below always passes. If a popup
    ''' was open, CriteriaChanged is raised once there and again at the end. The cycle runs over "7"
    ''' and "8".
    ''' </summary>
    Private Sub SortDateClick(sender As Object, e As RoutedEventArgs)

        Try
            If Me.tmrSelectionChanged IsNot Nothing Then
                Try
                    Me.tmrSelectionChanged.Stop()
                Catch ex As Exception

                End Try
                Try
                    Me.tmrSelectionChanged.Enabled = False
                Catch ex As Exception

                End Try
            End If
            Me.tmrSelectionChanged = Nothing
        Catch ex As Exception

        End Try

        ' A filter popup left open is closed and applied first, so the sort still changes.
        LeavePopups()
        If Not poClass.IsOpen Then
            Select Case msSorting
                Case "7"
                    msSorting = "8"
                Case "8"
                    msSorting = "0"
                Case Else
                    msSorting = "7"
            End Select
            SetSortButtonVisibility()
        End If

        RaiseEvent CriteriaChanged()
    End Sub

    ''' <summary>
    ''' Same as the date header, cycling over "9" and "10".
    ''' </summary>
    Private Sub SortEnteredClick(sender As Object, e As RoutedEventArgs)

        Try
            If Me.tmrSelectionChanged IsNot Nothing Then
                Try
                    Me.tmrSelectionChanged.Stop()
                Catch ex As Exception

                End Try
                Try
                    Me.tmrSelectionChanged.Enabled = False
                Catch ex As Exception

                End Try
            End If
            Me.tmrSelectionChanged = Nothing
        Catch ex As Exception

        End Try

        ' A filter popup left open is closed and applied first, so the sort still changes.
        LeavePopups()
        If Not poClass.IsOpen Then
            Select Case msSorting
                Case "9"
                    msSorting = "10"
                Case "10"
                    msSorting = "0"
                Case Else
                    msSorting = "9"
            End Select
            SetSortButtonVisibility()
        End If

        RaiseEvent CriteriaChanged()
    End Sub

    ''' <summary>
    ''' Any change in the email combo also cancels a pending preview before the new exclusion is
    ''' applied.
    ''' </summary>
    Private Sub oEmailExclusions_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles oEmailExclusions.SelectionChanged

        Try
            If Me.tmrSelectionChanged IsNot Nothing Then
                Try
                    Me.tmrSelectionChanged.Stop()
                Catch ex As Exception

                End Try
                Try
                    Me.tmrSelectionChanged.Enabled = False
                Catch ex As Exception

                End Try
            End If
            Me.tmrSelectionChanged = Nothing
        Catch ex As Exception

        End Try

        Select Case True
            Case cbEmails.SelectedIndex = 0
                EmailExclusions = ""

            Case cbEmails.SelectedIndex = 1
                EmailExclusions = "O"

            Case cbEmails.SelectedIndex = 2
                EmailExclusions = "A"

            Case Else
                EmailExclusions = ""
        End Select

        RaiseEvent CriteriaChanged()

    End Sub

#End Region


#Region "mousedown and mouseleave events"


    ''' <summary>
    ''' Marks the press handled so it does not bubble to the window's MouseDown, whose LeavePopups
    ''' would otherwise close and commit the popup in the same click. The three handlers that follow
    ''' do the same for the other filter buttons.
    ''' </summary>
    Private Sub btnFilterType_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles btnFilterType.MouseDown
        e.Handled = True
    End Sub

    Private Sub btnFilteredType_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles btnFilteredType.MouseDown
        e.Handled = True
    End Sub

    Private Sub btnFilterClass_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles btnFilterClass.MouseDown
        e.Handled = True
    End Sub

    Private Sub btnFilteredClass_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles btnFilteredClass.MouseDown
        e.Handled = True
    End Sub


    ''' <summary>
    ''' Moving the pointer out of the type list closes its popup and commits the filter.
    ''' </summary>
    Private Sub TypeFilter_MouseLeave(sender As Object, e As MouseEventArgs) Handles TypeFilter.MouseLeave
        poType.IsOpen = False
        ProcessTypeFilter()
    End Sub

    ''' <summary>
    ''' The same for the class list and its popup.
    ''' </summary>
    Private Sub ClassFilter_MouseLeave(sender As Object, e As MouseEventArgs) Handles ClassFilter.MouseLeave
        poClass.IsOpen = False
        ProcessClassFilter()
    End Sub

#End Region

#Region "folder panel events"


    ''' <summary>
    ''' Every request is answered with the data cached by ShowFolders, whatever the mode, key or
    ''' folder id. It is Nothing if ShowFolders has not run yet.
    ''' </summary>
    Private Sub dfControl_GetTreeView(ByVal MaintenanceMode As KHDocFolderTree.DocFolderMaintenanceMode, ByVal sKey As String, ByVal iFolderID As Integer, ByRef oDS As System.Data.DataSet) Handles dfControl.GetTreeView
        oDS = moDocFolders
    End Sub

    ''' <summary>
    ''' CriteriaChanged is raised first and the list rebound afterwards, so if a handler replaces
    ''' colAttachments the new collection is the one shown.
    ''' </summary>
    Private Sub dfControl_SelectedFolderChanged(FolderID As Integer, FolderName As String, FolderPath As String) Handles dfControl.SelectedFolderChanged
        RaiseEvent CriteriaChanged()

        lvCaseDocuments.ItemsSource = colAttachments
    End Sub

    ''' <summary>
    ''' Hovering over the collapsed folder strip opens the tree.
    ''' </summary>
    Private Sub gFolderView_MouseEnter(sender As Object, e As MouseEventArgs) Handles gFolderView.MouseEnter
        ShowFolders()
    End Sub

    ''' <summary>
    ''' Swaps the strip for the tree container and points the tree at the case with folder 0.
    ''' GetDocFolderTree is raised in line, so moDocFolders is filled before the timer starts. Any
    ''' pending load timer is replaced, so repeated hovers lead to one reload 100 ms after the last.
    ''' </summary>
    Private Sub ShowFolders()
        gFolderView.Visibility = Visibility.Collapsed
        gdfControlContainer.Visibility = Visibility.Visible

        dfControl.FolderID = 0
        dfControl.KeyValue = CaseRef
        RaiseEvent GetDocFolderTree(CaseRef, moDocFolders)

        If tmrLoadDocFolders IsNot Nothing Then
            tmrLoadDocFolders.Stop()
            tmrLoadDocFolders.Enabled = False
            tmrLoadDocFolders = Nothing
        End If

        tmrLoadDocFolders = New System.Windows.Forms.Timer
        tmrLoadDocFolders.Interval = 100
        tmrLoadDocFolders.Start()

    End Sub

    ''' <summary>
    ''' Only an unpinned tree collapses back to the strip when the pointer leaves; a pinned one
    ''' stays open.
    ''' </summary>
    Private Sub gDocFolderGrid_MouseLeave(sender As Object, e As MouseEventArgs) Handles gDocFolderGrid.MouseLeave
        If gFoldersPinOff.Visibility = Visibility.Visible Then
            gdfControlContainer.Visibility = Visibility.Collapsed
            gFolderView.Visibility = Visibility.Visible
        End If
    End Sub

    ''' <summary>
    ''' Flips the pin icons and stores "on" or "off", which Loaded reads to show the tree at
    ''' startup.
    ''' </summary>
    Private Sub gFolderPinToggle_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles gFolderPinToggle.MouseLeftButtonUp

        If gFoldersPinOff.Visibility = Visibility.Visible Then
            gFoldersPinOn.Visibility = Visibility.Visible
            gFoldersPinOff.Visibility = Visibility.Collapsed
        Else
            gFoldersPinOff.Visibility = Visibility.Visible
            gFoldersPinOn.Visibility = Visibility.Collapsed
        End If

        'Does user have folder view pinned on (default=OFF)
        Dim oReg As RegistryKey = GetKHOUTLRegistryKey()

        If gFoldersPinOff.Visibility = Visibility.Visible Then
            oReg.SetValue("OpenCaseAttachments_folderpin", "off", RegistryValueKind.String)
        Else
            oReg.SetValue("OpenCaseAttachments_folderpin", "on", RegistryValueKind.String)
        End If
    End Sub

#End Region

    ''' <summary>
    ''' The fit flag is saved as "True" or "False", the form Boolean.TryParse reads back. The zoom
    ''' factor is saved only when it is nonzero, so the last nonzero factor stays stored.
    ''' </summary>
    Private Sub PDFZoomSettingChanged()
        Dim oReg As RegistryKey = GetKHOUTLRegistryKey()
        oReg.SetValue("OpenCaseAttachmentsZoomFit", pvPreview.PDFFitToWidth.ToString)
        If pvPreview.PDFZoomFactor Then
            oReg.SetValue("OpenCaseAttachmentsZoomFactor", pvPreview.PDFZoomFactor.ToString)
        End If
    End Sub

    Private Sub SetPreviewPDFZoom()

        ' Activated calls this again, so the handler attached at the end is first taken off; the
        ' stored zoom is then applied without being written back.
        RemoveHandler Me.pvPreview.PDFZoomSettingChanged, AddressOf PDFZoomSettingChanged
        Dim oReg As RegistryKey = GetKHOUTLRegistryKey()

        ' The defaults are fit-to-width with 100 per cent zoom, and a missing fit value reads as
        ' "True". Boolean.TryParse sets its result to False on failure, so a stored "yes" fails to
        ' parse, leaves blnFitToWidth False and falls through to the zoom branch.
        Dim blnFitToWidth As Boolean = True
        Dim sZoom As String
        Dim dZoom As Double = 100

        Try
            If Boolean.TryParse(oReg.GetValue("OpenCaseAttachmentsZoomFit", "True"), blnFitToWidth) Then
                Me.pvPreview.PDFFitToWidth = blnFitToWidth
            End If
        Catch ex As Exception
            blnFitToWidth = True
            Me.pvPreview.PDFFitToWidth = blnFitToWidth
        End Try

        If blnFitToWidth = False Then
            Try

                ' A missing factor reads as "100". A stored "150" sets zoom 150, while "0" or a
                ' non-number such as "abc" falls back to fit-to-width.
                sZoom = oReg.GetValue("OpenCaseAttachmentsZoomFactor", "100")
                If Double.TryParse(sZoom, dZoom) Then
                    If dZoom Then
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

        ' Attached only after the stored values are applied, so applying them is not saved back to
        ' the registry.
        AddHandler Me.pvPreview.PDFZoomSettingChanged, AddressOf PDFZoomSettingChanged

    End Sub

End Class
