' Runs a WPF dialog where the user narrows a case's documents by class, type, search text and
' email exclusion, previews the selected document and attaches the chosen rows, optionally
' converted to PDF. The host passes in the lists and case details through properties. It refills
' them when CriteriaChanged is raised, answers GetDocFolderTree and DocPreview, and does each
' attachment in its AttachDocument handler. Previews are debounced through tmrSelectionChanged, a
' 500 ms Windows Forms timer, and nearly every user action stops that timer first so a pending
' preview does not fire in the middle of the action. Attaching ends with an idle-priority
' DispatcherTimer that clears the list and closes the window. Maximised state, folder pin and PDF
' zoom are kept in the registry between openings.
Option Explicit On

Imports KHDocFolderTree
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading

Public Class AddCaseAttachmentsFmw
    ''' <summary>
    ''' One-shot timer that defers the folder tree reload until 100 ms after ShowFolders. It is
    ''' WithEvents, so assigning a new Timer wires its Tick handler and setting the field to Nothing
    ''' unhooks it.
    ''' </summary>
    Private WithEvents tmrLoadDocFolders As Windows.Forms.Timer
    ''' <summary>
    ''' Ticks from DateTime.Now, taken in the constructor rather than on Loaded. The Closed handler
    ''' compares it with the closing time.
    ''' </summary>
    Dim mnDialogLoaded As Long
    Dim mbUseDocFolders As Boolean
    ''' <summary>
    ''' Folder data set cached by ShowFolders from the host's GetDocFolderTree handler.
    ''' dfControl_GetTreeView hands it back whenever the tree asks for data.
    ''' </summary>
    Dim moDocFolders As DataSet = Nothing
    Public Event CriteriaChanged()
    ''' <summary>
    ''' oDS is ByRef, so the host's handler fills the data set for the given case reference.
    ''' moDocFolders then holds it.
    ''' </summary>
    Public Event GetDocFolderTree(ByVal sMatter As String, ByRef oDS As DataSet)
    ''' <summary>
    ''' Raised as soon as a newly selected row is found in DoSelectionChanged, before the debounced
    ''' preview runs.
    ''' </summary>
    Public Event DocPreview(ByVal nTrackReference As Integer)
    ''' <summary>
    ''' Reset to False at the start of each attach. tCloseMe_Tick ends winword processes in the
    ''' current session only if this flag is True when the close timer ticks.
    ''' </summary>
    Dim mbKillWord As Boolean

    Property Cancelled As Boolean
    Property colDocumentClasses As List(Of DocumentClass)
    Property colDocumentTypes As List(Of CaseDocumentType)
    Property colAttachments As List(Of CaseAttachment)
    Property CaseRef As String = ""
    Property CaseDesc As String = ""
    Property EmailExclusions As String = ""
    Property Search As String = ""
    Property oMailItem As Object
    ''' <summary>
    ''' Sort code from "0" to "10". "0" means unsorted, and each column has an ascending and a
    ''' descending code, as listed in SetSortButtonVisibility.
    ''' </summary>
    Dim msSorting As String = "0"
    Property ConvertToPDF As Boolean
    Property IncludeTrackChanges As Boolean
    ''' <summary>
    ''' Returns 0 when no folder is selected in the tree, otherwise the selected folder's id.
    ''' </summary>
    Public ReadOnly Property DocFolderID() As Integer
        Get
            If dfControl.SelectedFolder Is Nothing Then
                Return 0
            Else
                Return dfControl.SelectedFolder.id
            End If
        End Get
    End Property
    Property msTempFolder As String
    Property InspectorObj As Object = Nothing
    ''' <summary>
    ''' Raised once per selected row by AttachDocuments. The handler does the actual attachment and
    ''' receives the resolved folder id, which is 0 when no folder is chosen.
    ''' </summary>
    Public Event AttachDocument(ByVal nTrackReference As Integer,
                                ByVal nDocFolderID As Integer,
                                ByVal strFilePath As String,
                                ByVal strUNCFilePath As String,
                                ByVal strDocument As String,
                                ByVal strExtension As String,
                                ByVal bConvertToPDF As Boolean,
                                ByVal bIncludeTrackChanges As Boolean,
                                ByVal nLinkToFileOption As Integer,
                                ByVal bRemoveTrackReference As Boolean)
    ''' <summary>
    ''' The last preview request stored by SubmitPreview. tmrSelectionChanged_Tick reads these
    ''' values when the debounce delay has passed.
    ''' </summary>
    Dim msPreviewDoc As String = ""
    Dim msPreviewUNC As String = ""
    Dim msPreviewTemp As String
    Dim mnPreviewTrackReference As Integer = 0
    ''' <summary>
    ''' Debounce timer for previews. Assigning a new Timer to this WithEvents field hooks
    ''' tmrSelectionChanged_Tick, and setting it to Nothing unhooks it, so a handler that clears the
    ''' field stops a preview that is still pending.
    ''' </summary>
    Private WithEvents tmrSelectionChanged As Windows.Forms.Timer
    ''' <summary>
    ''' Set to cbEmails only on Loaded. Because the field is WithEvents, email-filter changes made
    ''' before then do not reach oEmailExclusions_SelectionChanged.
    ''' </summary>
    Private WithEvents oEmailExclusions As ComboBox
    ''' <summary>
    ''' When protected mode is on, the constructor replaces this with
    ''' Globals.MyCurrentAdobeProcesses. The Closing handler passes it to
    ''' Globals.KillAdobeProcesses.
    ''' </summary>
    Private moPreviouslyLoadedAdobes As New Dictionary(Of Integer, Process)

    Public Property UseDocFolders As Boolean
        Get
            Return mbUseDocFolders
        End Get
        Set(value As Boolean)
            mbUseDocFolders = value
        End Set
    End Property
    ''' <summary>
    ''' Setting the code also refreshes the header arrows, so set it only after construction, when
    ''' the buttons exist.
    ''' </summary>
    Public Property Sorting As String
        Get
            Return msSorting
        End Get
        Set(value As String)
            msSorting = value
            SetSortButtonVisibility()
        End Set
    End Property

#Region "Dialog sizing and positioning"
    ''' <summary>
    ''' Logs when the window stayed open more than two minutes. For example, ticks 3.5 minutes apart
    ''' give TotalMinutes 3.5 and the message "Dialog ignored for 3.5 minutes".
    ''' </summary>
    Private Sub AddCaseAttachmentsFmw_Closed(sender As System.Object, e As System.EventArgs) Handles Me.Closed
        Dim nDialogUnloaded As Long = DateTime.Now.Ticks
        Dim oDiff As TimeSpan
        oDiff = New TimeSpan(nDialogUnloaded - mnDialogLoaded)
        If oDiff.TotalMinutes > 2 Then
            DoAskToLog(TypeName(Me), "Dialog ignored for " & oDiff.TotalMinutes.ToString & " minutes", Nothing)
        End If
    End Sub
    ''' <summary>
    ''' The window state is saved for the next Loaded. DoEvents pumps the Windows Forms queue so the
    ''' cleared preview is handled before the window closes; with protected mode on, the readers the
    ''' preview started are then ended.
    ''' </summary>
    Private Sub AddCaseAttachmentsFmw_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Me.SaveWindowState()
        Me.msPreviewTemp = "about:blank"
        Me.pvPreview.Clear()
        System.Windows.Forms.Application.DoEvents()
        If Globals.IsAdobeProtectedModeEnabled Then Globals.KillAdobeProcesses(Me.moPreviouslyLoadedAdobes)
    End Sub
    ''' <summary>
    ''' colDocumentTypes must already be set, because ProcessTypeFilter loops over it here. The
    ''' folder panel is shown only when UseDocFolders was set before the window loaded.
    ''' </summary>
    Private Sub AddCaseAttachmentsFmw_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Dim oReg As Microsoft.Win32.RegistryKey = GetKHOUTLRegistryKey()
        cbConvertToPDF.IsChecked = ConvertToPDF
        cbIncludeTrackChanges.IsChecked = IncludeTrackChanges
        ' Missing values default to "no" and "off", so the window opens normal-sized with the
        ' folder tree unpinned.
        If oReg.GetValue("AddCaseAttachments_maximized", "no") = "yes" Then
            Me.WindowState = Windows.WindowState.Maximized
        End If
        Me.lblCaseCode.Text = CaseRef
        Me.lblCaseDesc.Text = CaseDesc
        UpdateContent()
        ProcessTypeFilter()
        ' Hooking the email combo box this late keeps its initial selection from raising
        ' CriteriaChanged during load.
        Me.oEmailExclusions = cbEmails

        If Me.mbUseDocFolders Then
            Me.gDocFolderGrid.Visibility = Windows.Visibility.Visible
            ' A pinned tree is expanded and loaded straight away. Unpinned, it stays collapsed
            ' until the mouse enters gFolderView.
            If oReg.GetValue("AddCaseAttachments_folderpin", "off") = "on" Then
                Me.gFoldersPinOn.Visibility = Windows.Visibility.Visible
                Me.gFoldersPinOff.Visibility = Windows.Visibility.Collapsed
                Me.ShowFolders()
            End If
        Else
            Me.gDocFolderGrid.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub
    ''' <summary>
    ''' Runs once. The timer is stopped and released before the reload, so it cannot tick again.
    ''' </summary>
    Private Sub tmrLoadDocFolders_Tick(sender As System.Object, e As System.EventArgs) Handles tmrLoadDocFolders.Tick
        If Not Me.tmrLoadDocFolders Is Nothing Then
            Me.tmrLoadDocFolders.Stop()
            Me.tmrLoadDocFolders.Enabled = False
            Me.tmrLoadDocFolders = Nothing
        End If

        ' The current selection, or 0 when none is selected, is remembered and selected again
        ' after the reload, so the user keeps their folder.
        Dim nFolderID As Integer = 0
        If Me.dfControl.SelectedFolder Is Nothing Then
            nFolderID = 0
        Else
            nFolderID = Me.dfControl.SelectedFolder.id
        End If
        Me.dfControl.ReloadTreeview()
        Me.dfControl.SelectFolderId(nFolderID)
    End Sub
    ''' <summary>
    ''' Writes "yes" or "no" under AddCaseAttachments_maximized. The Loaded handler reads it back.
    ''' </summary>
    Private Sub SaveWindowState()
        Dim oReg As Microsoft.Win32.RegistryKey = GetKHOUTLRegistryKey()
        If Me.WindowState = Windows.WindowState.Maximized Then
            oReg.SetValue("AddCaseAttachments_maximized", "yes", Microsoft.Win32.RegistryValueKind.String)
        Else
            oReg.SetValue("AddCaseAttachments_maximized", "no", Microsoft.Win32.RegistryValueKind.String)
        End If
    End Sub
    ''' <summary>
    ''' Rebinds the three lists to the current collections. The host can call this after replacing
    ''' colDocumentClasses, colDocumentTypes or colAttachments.
    ''' </summary>
    Public Sub UpdateContent()
        Me.lvClassFilter.ItemsSource = Me.colDocumentClasses
        Me.lvTypeFilter.ItemsSource = Me.colDocumentTypes
        Me.lvCaseDocuments.ItemsSource = Me.colAttachments
    End Sub
    ''' <summary>
    ''' Pressing in the window, resizing it or moving it all cancel a pending preview and close any
    ''' open filter popup.
    ''' </summary>
    Private Sub AddCaseAttachmentsFmw_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseDown
        LeavePopups()
    End Sub
    Private Sub AddCaseAttachmentsFmw_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        LeavePopups()
    End Sub
    Private Sub AddCaseAttachmentsFmw_LocationChanged(sender As Object, e As EventArgs) Handles Me.LocationChanged
        LeavePopups()
    End Sub

    ''' <summary>
    ''' Any filter popup that is open gets closed, and its selections are applied through
    ''' ProcessClassFilter or ProcessTypeFilter. A popup that is already closed raises nothing.
    ''' </summary>
    Public Sub LeavePopups()
        Try
            If Not Me.tmrSelectionChanged Is Nothing Then
                Try
                    Me.tmrSelectionChanged.Stop()
                Catch ex As System.Exception
                    'do nothing
                End Try
                Try
                    Me.tmrSelectionChanged.Enabled = False
                Catch ex As System.Exception
                    'do nothing
                End Try
            End If
            Me.tmrSelectionChanged = Nothing
        Catch ex As System.Exception
            'do nothing
        End Try
        ' Closing a popup is what commits its ticked entries, so CriteriaChanged is raised only
        ' for a popup that was actually open.
        If Me.poClass.IsOpen Then
            Me.poClass.IsOpen = False
            Me.ProcessClassFilter()
        End If
        If Me.poType.IsOpen Then
            Me.poType.IsOpen = False
            Me.ProcessTypeFilter()
        End If
    End Sub
#End Region

#Region "Dialogue code"

    ''' <summary>
    ''' sCaseLabel replaces every occurrence of "Case" in the title and in tbSelectedCase.
    ''' bFileSharingEnabled is passed straight to the folder tree control.
    ''' </summary>
    Public Sub New(ByVal sCaseLabel As String, ByVal bFileSharingEnabled As Boolean)
        ' The timestamp is taken before InitializeComponent, so the time logged on close includes
        ' window construction.
        Me.mnDialogLoaded = DateTime.Now.Ticks
        ' This call is required by the designer.
        InitializeComponent()
        KHPreviewControl.PreviewControl.AdobePreviewer = GetAdobeViewer()
        Me.tbSelectedCase.Text = Me.tbSelectedCase.Text.Replace("Case", sCaseLabel)
        Me.Title = Me.Title.Replace("Case", sCaseLabel)
        Me.dfControl.FileSharingEnabled = bFileSharingEnabled

        'capture list of existing adobe processes, so can evaluate later
        If Globals.IsAdobeProtectedModeEnabled Then
            Me.moPreviouslyLoadedAdobes = Globals.MyCurrentAdobeProcesses
        End If
        ' Stored zoom settings are applied before the zoom-changed handler is attached, so
        ' restoring them does not write straight back to the registry.
        SetPreviewPDFZoom()
    End Sub
#Region "Filter processing code"
    ''' <summary>
    ''' colDocumentClasses must not be Nothing. With any entry ticked, the filled filter button is
    ''' shown instead of the plain one.
    ''' </summary>
    Private Sub ProcessClassFilter()
        Dim bSelected As Boolean = False
        For Each oClass As DocumentClass In Me.colDocumentClasses
            If oClass.Selected Then
                bSelected = True
            End If
        Next
        If bSelected Then
            Me.btnFilterClass.Visibility = Windows.Visibility.Hidden
            Me.btnFilteredClass.Visibility = Windows.Visibility.Visible
        Else
            Me.btnFilteredClass.Visibility = Windows.Visibility.Hidden
            Me.btnFilterClass.Visibility = Windows.Visibility.Visible
        End If
        ' Raised even when no selection changed, so the host requeries each time a popup closes.
        RaiseEvent CriteriaChanged()
    End Sub
    Private Sub ProcessTypeFilter()
        Dim bSelected As Boolean = False
        For Each oType As CaseDocumentType In Me.colDocumentTypes
            If oType.Selected Then
                bSelected = True
            End If
        Next
        If bSelected Then
            Me.btnFilterType.Visibility = Windows.Visibility.Hidden
            Me.btnFilteredType.Visibility = Windows.Visibility.Visible
        Else
            Me.btnFilteredType.Visibility = Windows.Visibility.Hidden
            Me.btnFilterType.Visibility = Windows.Visibility.Visible
        End If
        RaiseEvent CriteriaChanged()
    End Sub
#End Region

#Region "User-control initiated code"
    ''' <summary>
    ''' Both the plain and the filled class button land here. The type popup is closed and applied
    ''' first, so at most one popup is open, and the class popup is then toggled.
    ''' </summary>
    Private Sub btnFilterClass_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnFilterClass.Click, btnFilteredClass.Click
        Try
            If Not Me.tmrSelectionChanged Is Nothing Then
                Try
                    Me.tmrSelectionChanged.Stop()
                Catch ex As System.Exception
                    'do nothing
                End Try
                Try
                    Me.tmrSelectionChanged.Enabled = False
                Catch ex As System.Exception
                    'do nothing
                End Try
            End If
            Me.tmrSelectionChanged = Nothing
        Catch ex As System.Exception
            'do nothing
        End Try
        If Me.poType.IsOpen Then
            Me.poType.IsOpen = False
            Me.ProcessTypeFilter()
        End If
        If Me.poClass.IsOpen Then
            Me.poClass.IsOpen = False
            Me.ProcessClassFilter()
        Else
            Me.poClass.IsOpen = True
        End If
        ' Marking the click handled keeps it from bubbling further up the visual tree.
        e.Handled = True
    End Sub
    Private Sub btnFilterType_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnFilterType.Click, btnFilteredType.Click
        Try
            If Not Me.tmrSelectionChanged Is Nothing Then
                Try
                    Me.tmrSelectionChanged.Stop()
                Catch ex As System.Exception
                    'do nothing
                End Try
                Try
                    Me.tmrSelectionChanged.Enabled = False
                Catch ex As System.Exception
                    'do nothing
                End Try
            End If
            Me.tmrSelectionChanged = Nothing
        Catch ex As System.Exception
            'do nothing
        End Try
        If Me.poClass.IsOpen Then
            Me.poClass.IsOpen = False
            Me.ProcessClassFilter()
        End If
        If Me.poType.IsOpen Then
            Me.poType.IsOpen = False
            Me.ProcessTypeFilter()
        Else
            Me.poType.IsOpen = True
        End If
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Search only takes effect on this button, on Enter, or through the Escape and Delete keys
    ''' handled in txtSearch_KeyUp. Typing alone does not change it.
    ''' </summary>
    Private Sub btnGoSearch_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnGoSearch.Click
        Try
            If Not Me.tmrSelectionChanged Is Nothing Then
                Try
                    Me.tmrSelectionChanged.Stop()
                Catch ex As System.Exception
                    'do nothing
                End Try
                Try
                    Me.tmrSelectionChanged.Enabled = False
                Catch ex As System.Exception
                    'do nothing
                End Try
            End If
            Me.tmrSelectionChanged = Nothing
        Catch ex As System.Exception
            'do nothing
        End Try
        Me.Search = Me.txtSearch.Text
        RaiseEvent CriteriaChanged()
    End Sub
    ''' <summary>
    ''' Resets the search text and every class and type tick, then shows both filter buttons in
    ''' their unfiltered state.
    ''' </summary>
    Private Sub btnClearSearch_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnClearSearch.Click
        Try
            If Not Me.tmrSelectionChanged Is Nothing Then
                Try
                    Me.tmrSelectionChanged.Stop()
                Catch ex As System.Exception
                    'do nothing
                End Try
                Try
                    Me.tmrSelectionChanged.Enabled = False
                Catch ex As System.Exception
                    'do nothing
                End Try
            End If
            Me.tmrSelectionChanged = Nothing
        Catch ex As System.Exception
            'do nothing
        End Try
        Me.txtSearch.Text = ""
        Me.Search = ""

        For Each oClass As DocumentClass In Me.colDocumentClasses
            oClass.Selected = False
        Next
        For Each oType As CaseDocumentType In Me.colDocumentTypes
            oType.Selected = False
        Next
        ' Setting ItemsSource to Nothing and back rebuilds the item containers, so the cleared
        ' Selected values show in the popup lists.
        Me.lvTypeFilter.ItemsSource = Nothing
        Me.lvTypeFilter.ItemsSource = Me.colDocumentTypes
        ProcessTypeFilter()

        Me.lvClassFilter.ItemsSource = Nothing
        Me.lvClassFilter.ItemsSource = Me.colDocumentClasses
        Me.btnFilteredType.Visibility = Windows.Visibility.Hidden
        Me.btnFilterType.Visibility = Windows.Visibility.Visible
        Me.btnFilteredClass.Visibility = Windows.Visibility.Hidden
        Me.btnFilterClass.Visibility = Windows.Visibility.Visible
        RaiseEvent CriteriaChanged()
    End Sub
    ''' <summary>
    ''' Enter applies the text and Escape clears it. Delete applies only once the box is empty, for
    ''' example deleting the last character of "abc" sets Search to "".
    ''' </summary>
    Private Sub txtSearch_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles txtSearch.KeyUp
        If e.Key = Input.Key.Enter Then
            Try
                If Not Me.tmrSelectionChanged Is Nothing Then
                    Try
                        Me.tmrSelectionChanged.Stop()
                    Catch ex As System.Exception
                        'do nothing
                    End Try
                    Try
                        Me.tmrSelectionChanged.Enabled = False
                    Catch ex As System.Exception
                        'do nothing
                    End Try
                End If
                Me.tmrSelectionChanged = Nothing
            Catch ex As System.Exception
                'do nothing
            End Try
            Me.Search = Me.txtSearch.Text
            RaiseEvent CriteriaChanged()
        ElseIf e.Key = Input.Key.Escape Then
            Try
                If Not Me.tmrSelectionChanged Is Nothing Then
                    Try
                        Me.tmrSelectionChanged.Stop()
                    Catch ex As System.Exception
                        'do nothing
                    End Try
                    Try
                        Me.tmrSelectionChanged.Enabled = False
                    Catch ex As System.Exception
                        'do nothing
                    End Try
                End If
                Me.tmrSelectionChanged = Nothing
            Catch ex As System.Exception
                'do nothing
            End Try
            Me.txtSearch.Text = ""
            Me.Search = ""
            RaiseEvent CriteriaChanged()
        ElseIf e.Key = Input.Key.Delete Then
            'delete key applies to what we are editing, so ensure
            'user not trying to delete from textbox.
            Try
                If Not Me.tmrSelectionChanged Is Nothing Then
                    Try
                        Me.tmrSelectionChanged.Stop()
                    Catch ex As System.Exception
                        'do nothing
                    End Try
                    Try
                        Me.tmrSelectionChanged.Enabled = False
                    Catch ex As System.Exception
                        'do nothing
                    End Try
                End If
                Me.tmrSelectionChanged = Nothing
            Catch ex As System.Exception
                'do nothing
            End Try
            ' A Delete that leaves text in the box is treated as editing and raises nothing.
            If Me.txtSearch.Text = "" Then
                Search = ""
                RaiseEvent CriteriaChanged()
            End If
        End If
    End Sub
    Private Sub btnAttach_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnAttach.Click
        AttachDocuments()
    End Sub
    Private WithEvents tCloseMe As DispatcherTimer
    ''' <summary>
    ''' Used by the Attach button and by double-clicking a row. It raises AttachDocument for every
    ''' selected row and then schedules the window to close.
    ''' </summary>
    Private Sub AttachDocuments()
        'Stop working with selection changed code
        Try
            If Not Me.tmrSelectionChanged Is Nothing Then
                Try
                    Me.tmrSelectionChanged.Stop()
                Catch ex As System.Exception
                    'do nothing
                End Try
                Try
                    Me.tmrSelectionChanged.Enabled = False
                Catch ex As System.Exception
                    'do nothing
                End Try
            End If
            Me.tmrSelectionChanged = Nothing
        Catch ex As System.Exception
            'do nothing
        End Try

        Dim nFolderID As Integer = 0
        Dim oAttachment As CaseAttachment
        Dim bConverted As Boolean

        mbKillWord = False 'set FALSE, in case we click "attach" early.
        Try
            nFolderID = 0
            ' A selected folder with id 0 is treated the same as no folder, so handlers always
            ' receive 0 for "no folder".
            If Not Me.dfControl Is Nothing AndAlso
                    Not Me.dfControl.SelectedFolder Is Nothing AndAlso
                    Not Me.dfControl.SelectedFolder.id = 0 Then
                nFolderID = Me.dfControl.SelectedFolder.id
            End If
            ' Each item is treated as a CaseAttachment. Any exception in the loop ends it
            ' silently, and no further rows are attached.
            For Each oAttachment In Me.lvCaseDocuments.SelectedItems
                bConverted = False
                ' Conversion is tried per row. If ConvertToPDF throws or returns an empty path,
                ' the row keeps its original paths and is reported with bConverted False.
                If cbConvertToPDF.IsChecked Then
                    BusyOrNot.SetBusy()
                    PDFConverter.msTempFolder = msTempFolder
                    Dim sConvertedFile As String = String.Empty

                    Try
                        sConvertedFile = PDFConverter.ConvertToPDF(Me.Dispatcher,
                                                               CInt(oAttachment.TrackReference),
                                                               0,
                                                               cbIncludeTrackChanges.IsChecked,
                                                               mbKillWord)
                    Catch
                        sConvertedFile = String.Empty
                    End Try
                    If Not String.IsNullOrEmpty(sConvertedFile) Then
                        oAttachment.FilePath = sConvertedFile
                        oAttachment.UNCFilePath = sConvertedFile
                        ' The extension becomes "pdf" only when the converted file really ends in
                        ' .pdf. A converted file with another extension keeps the row's old
                        ' Extension.
                        If IO.Path.GetExtension(sConvertedFile).ToLower = ".pdf" Then
                            oAttachment.Extension = "pdf"
                        End If
                        bConverted = True
                    End If
                End If
                ' bConverted, not the check box, tells the handler whether a PDF was produced.
                ' nLinkToFileOption is the cmbLinkToFile index: 0 attaches the file, 1 attaches a
                ' link. A failure on one row is logged and the remaining rows are still attached.
                Try
                    RaiseEvent AttachDocument(CInt(oAttachment.TrackReference),
                                              nFolderID,
                                              oAttachment.FilePath,
                                              oAttachment.UNCFilePath,
                                              oAttachment.Document,
                                              oAttachment.Extension,
                                              bConverted,
                                              cbIncludeTrackChanges.IsChecked,
                                              Me.cmbLinkToFile.SelectedIndex,
                                              Me.cbRemoveTrackreference.IsChecked)
                Catch ex As System.Exception
                    DoAskToLog(TypeName(Me), "Could not attach " & oAttachment.UNCFilePath, ex)
                End Try
            Next
        Catch ex As System.Exception
            'there might be an error if we double clicked an attachment, in which case SelectedItems.Count=0
            'so do nothing.
        End Try

        ' Any earlier close timer is stopped first, so a second attach replaces it rather than
        ' adding another close.
        If Not Me.tCloseMe Is Nothing Then
            Try
                Me.tCloseMe.Stop()
            Catch ex As System.Exception
                'do nothing
            End Try
        End If
        ' ApplicationIdle priority with a 500 ms interval delays the close until the dispatcher
        ' has finished higher-priority work left over from the attach.
        Me.tCloseMe = New DispatcherTimer(DispatcherPriority.ApplicationIdle)
        Me.tCloseMe.Interval = TimeSpan.FromMilliseconds(500)
        Me.tCloseMe.Start()
    End Sub
    ''' <summary>
    ''' Shuts down the preview debounce, empties the list's selection and source, sets Cancelled,
    ''' optionally ends winword, and then closes the window.
    ''' </summary>
    Private Sub tCloseMe_Tick(sender As Object, e As EventArgs) Handles tCloseMe.Tick
        'Now stop working with selection changed code
        If Not Me.tmrSelectionChanged Is Nothing Then
            Try
                Me.tmrSelectionChanged.Stop()
            Catch ex As System.Exception
                'do nothing
            End Try
            Try
                Me.tmrSelectionChanged.Enabled = False
            Catch ex As System.Exception
                'do nothing
            End Try
            Try
                Me.tmrSelectionChanged.Dispose()
            Catch ex As System.Exception
                'do nothing
            End Try
            Me.tmrSelectionChanged = Nothing
        End If

        ' Each step has its own Try, so a failure clearing the list still lets the window close.
        Try
            Me.lvCaseDocuments.SelectedItems.Clear()
        Catch ex As System.Exception
            'do nothing
        End Try
        Try
            Me.lvCaseDocuments.ItemsSource = Nothing
        Catch ex As System.Exception
            'do nothing
        End Try

        ' Cancelled is True on this path just as it is on Done.
        Me.Cancelled = True
        If mbKillWord Then
            Dim nSessionID As Integer = 0
            nSessionID = Process.GetCurrentProcess().SessionId
            Dim oWordProcesses() As Process = Process.GetProcessesByName("winword")
            For Each oWordProcess As Process In oWordProcesses
                ' Only processes in the current process's session are ended, so winword running in
                ' other sessions on the same machine is left alone.
                If oWordProcess.SessionId = nSessionID Then
                    Try
                        oWordProcess.Kill()
                    Catch ex As System.Exception
                        'do nothing
                    End Try
                End If
            Next
        End If

        If Not Me.tCloseMe Is Nothing Then
            Try
                Me.tCloseMe.Stop()
            Catch ex As System.Exception
                'do nothing
            End Try
        End If
        ' Closing raises the Closing handler, which saves window state and clears the preview.
        Me.Close()
    End Sub

    ''' <summary>
    ''' Cancels any pending preview and closes without attaching. Cancelled is set True.
    ''' </summary>
    Private Sub btnDone_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnDone.Click
        'Stop working with selection changed code
        Try
            If Not Me.tmrSelectionChanged Is Nothing Then
                Try
                    Me.tmrSelectionChanged.Stop()
                Catch ex As System.Exception
                    'do nothing
                End Try
                Try
                    Me.tmrSelectionChanged.Enabled = False
                Catch ex As System.Exception
                    'do nothing
                End Try
            End If
            Me.tmrSelectionChanged = Nothing
        Catch ex As System.Exception
            'do nothing
        End Try
        Me.Cancelled = True
        Me.Close()
    End Sub
#Region "Preview processing code"
    ''' <summary>
    ''' Debounces previews. Each call stores the request and restarts a fresh 500 ms timer, so the
    ''' last call within that window wins. For example, calls at 0 ms for A and 300 ms for B give
    ''' one preview of B at about 800 ms, and A is never shown.
    ''' </summary>
    Private Sub SubmitPreview(ByVal sPreviewdoc As String,
                              ByVal sPreviewUNC As String,
                              ByVal sPreviewTemp As String,
                              ByVal nPreviewTrackReference As Integer)
        'prevent multiple events being raised close together.
        Try
            ' The stored fields always end up equal to the arguments. A failure here skips
            ' starting the timer, so nothing is previewed.
            If msPreviewDoc <> sPreviewdoc Then
                Me.msPreviewDoc = sPreviewdoc
            End If
            If Me.msPreviewUNC <> sPreviewUNC Then
                Me.msPreviewUNC = sPreviewUNC
            End If
            If Me.msPreviewTemp <> sPreviewTemp Then
                Me.msPreviewTemp = sPreviewTemp
            End If
            If Me.mnPreviewTrackReference <> nPreviewTrackReference Then
                Me.mnPreviewTrackReference = nPreviewTrackReference
            End If
            If Not Me.tmrSelectionChanged Is Nothing Then
                Try
                    Me.tmrSelectionChanged.Stop()
                Catch ex As System.Exception
                    'do nothing
                End Try
                Try
                    Me.tmrSelectionChanged.Enabled = False
                Catch ex As System.Exception
                    'do nothing
                End Try
                Try
                    Me.tmrSelectionChanged = Nothing
                Catch ex As System.Exception
                    'do nothing
                End Try
            End If
        Catch ex As System.Exception
            Return
        End Try
        ' A new Timer is created each time instead of restarting the old one, and assigning it to
        ' the WithEvents field wires its Tick. If starting it throws, it is dropped again and no
        ' preview happens.
        Try
            Me.tmrSelectionChanged = New System.Windows.Forms.Timer
            Me.tmrSelectionChanged.Interval = 500
            Me.tmrSelectionChanged.Enabled = True
            Me.tmrSelectionChanged.Start()
        Catch ex As System.Exception
            Try
                Me.tmrSelectionChanged.Stop()
            Catch ex1 As System.Exception
                'do nothing
            End Try
            Try
                Me.tmrSelectionChanged.Enabled = False
            Catch ex2 As System.Exception
                'do nothing
            End Try
            Try
                Me.tmrSelectionChanged = Nothing
            Catch ex3 As System.Exception
                'do nothing
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Runs once per SubmitPreview. A Windows Forms timer repeats, so it is stopped, disposed and
    ''' released before the preview is shown.
    ''' </summary>
    Private Sub tmrSelectionChanged_Tick(sender As System.Object, e As System.EventArgs) Handles tmrSelectionChanged.Tick
        'if you disable and enable immediately after clicking
        'it still processes at interval - so don't do that.
        Try
            If Me.tmrSelectionChanged Is Nothing Then
                Exit Sub
            End If
            ' If shutting the timer down fails, the method returns without previewing.
            Me.tmrSelectionChanged.Stop()
            Me.tmrSelectionChanged.Enabled = False
            Me.tmrSelectionChanged.Dispose()
            Me.tmrSelectionChanged = Nothing
        Catch ex As System.Exception
            Return
        End Try
        Try
            ' With a non-zero track reference, the UNC path is previewed and its extension is
            ' passed upper-cased without the dot, for example "report.docx" gives "DOCX".
            If Me.mnPreviewTrackReference <> 0 Then
                Me.pvPreview.PreviewFile("foo", Me.msPreviewUNC,
                                     IO.Path.GetExtension(Me.msPreviewUNC).Replace(".", "").ToUpper, "",
                                     Me.mnPreviewTrackReference)
            ElseIf Not String.IsNullOrEmpty(Me.msPreviewUNC) AndAlso msPreviewUNC.ToLower <> "about:blank" Then
                ' With no track reference, the UNC path is used if it exists and FilePath
                ' otherwise. When both are "about:blank", as after the selection is emptied,
                ' PreviewFile is not called.
                If KHNetworkSecurity.NetworkSecurity.FileExists(Me.msPreviewUNC) Then
                    Me.pvPreview.PreviewFile("foo", Me.msPreviewUNC,
                                     IO.Path.GetExtension(Me.msPreviewUNC).Replace(".", "").ToUpper, "",
                                         Me.mnPreviewTrackReference)
                Else
                    Me.pvPreview.PreviewFile("foo", Me.msPreviewDoc,
                                     IO.Path.GetExtension(Me.msPreviewDoc).Replace(".", "").ToUpper, "",
                                         Me.mnPreviewTrackReference)
                End If
            End If
        Catch ex As System.Exception
            'do nothing
        End Try
    End Sub
#End Region


    ''' <summary>
    ''' Attaches only when the double click landed on a row's TextBlock or on an element whose
    ''' TemplatedParent converts to a ListViewItem. On anything else, such as the scrollbar, the
    ''' property read or conversion fails or returns Nothing and the method exits.
    ''' </summary>
    Private Sub lvCaseDocuments_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lvCaseDocuments.MouseDoubleClick
        'this is basically the same as the doneclick
        Dim oTextBlock As Controls.TextBlock = Nothing
        Dim oOriginalSource As Object = Nothing
        Dim oParent As ListViewItem = Nothing
        Try
            oTextBlock = TryCast(e.OriginalSource, Controls.TextBlock)
        Catch ex As System.Exception
            'do nothing
        End Try
        If oTextBlock Is Nothing Then
            Try
                oOriginalSource = e.OriginalSource
                oParent = oOriginalSource.TemplatedParent
            Catch ex As System.Exception
                'do nothing
            End Try
            If oParent Is Nothing Then
                Exit Sub
            End If
        End If
        AttachDocuments()
    End Sub
    ''' <summary>
    ''' Releasing the mouse over the list closes and applies any open filter popup, the same as
    ''' leaving the popup.
    ''' </summary>
    Private Sub lvCaseDocuments_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lvCaseDocuments.MouseUp
        'closes popups when the grid is clicked
        If Me.poClass.IsOpen Then
            Me.poClass.IsOpen = False
            Me.ProcessClassFilter()
        End If
        If Me.poType.IsOpen Then
            Me.poType.IsOpen = False
            Me.ProcessTypeFilter()
        End If
    End Sub
    Private Sub lvCaseDocuments_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles lvCaseDocuments.SelectionChanged
        DoSelectionChanged()
    End Sub
    ''' <summary>
    ''' AlreadyClicked marks rows that were already selected before this change, so the newly added
    ''' row can be found and previewed.
    ''' </summary>
    Private Sub DoSelectionChanged()
        Dim bShowPreview As Boolean
        Dim oAttachment As CaseAttachment

        'any time selection changes, restop message closer
        Try
            If Not Me.tmrSelectionChanged Is Nothing Then
                Try
                    Me.tmrSelectionChanged.Stop()
                Catch ex As System.Exception
                    'do nothing
                End Try
                Try
                    Me.tmrSelectionChanged.Enabled = False
                Catch ex As System.Exception
                    'do nothing
                End Try
            End If
            Me.tmrSelectionChanged = Nothing
        Catch ex As System.Exception
            'do nothing
        End Try

        ' With nothing selected, all marks are cleared and a blank request is submitted. That
        ' request is all "about:blank" with track reference 0, so no file is previewed.
        If Me.lvCaseDocuments.SelectedItems.Count = 0 Then
            'clear preview here.
            For Each oAttachment In Me.lvCaseDocuments.Items
                oAttachment.AlreadyClicked = False
            Next
            SubmitPreview("about:blank", "about:blank", "about:blank", 0)
            Exit Sub
        End If
        Try
            bShowPreview = False
            ' Each newly selected row raises DocPreview immediately and is submitted for preview.
            ' Because of the debounce, only the last one submitted is shown.
            For Each oAttachment In Me.lvCaseDocuments.SelectedItems
                If Not oAttachment.AlreadyClicked Then
                    bShowPreview = True

                    'this is put in as counterfoil to editing and saving docs in TAB-simple
                    'we remove track reference if submitting it to the editor. So tell the editor to put it in again
                    RaiseEvent DocPreview(CInt(oAttachment.TrackReference))
                    SubmitPreview(oAttachment.FilePath,
                                  oAttachment.UNCFilePath,
                                  oAttachment.TempFilePath,
                                  CInt(oAttachment.TrackReference))
                End If
                oAttachment.AlreadyClicked = True
            Next
            ' When nothing new was selected, for example a Ctrl+click that removed B from {A, B},
            ' the first selected item is previewed again.
            If Not bShowPreview Then
                oAttachment = CType(Me.lvCaseDocuments.SelectedItems.Item(0), CaseAttachment)
                SubmitPreview(oAttachment.FilePath,
                              oAttachment.UNCFilePath,
                              oAttachment.TempFilePath,
                              CInt(oAttachment.TrackReference))
            End If
            ' Marks are rebuilt so that exactly the current selection is flagged, ready for the
            ' next change.
            For Each oAttachment In Me.lvCaseDocuments.Items
                oAttachment.AlreadyClicked = False
            Next
            For Each oAttachment In Me.lvCaseDocuments.SelectedItems
                oAttachment.AlreadyClicked = True
            Next
        Catch ex As System.Exception
            Exit Sub
        End Try
    End Sub
#End Region
#End Region
#Region "List header click processing"
    ''' <summary>
    ''' The two type arrows are Collapsed and so give up their layout space. The other arrows are
    ''' Hidden and keep theirs.
    ''' </summary>
    Private Sub HideAllSortButtons()
        Me.btnSortTypeDown.Visibility = Windows.Visibility.Collapsed
        Me.btnSortTypeUp.Visibility = Windows.Visibility.Collapsed

        Me.btnSortDocumentDown.Visibility = Windows.Visibility.Hidden
        Me.btnSortDocumentUp.Visibility = Windows.Visibility.Hidden

        Me.btnSortClassDown.Visibility = Windows.Visibility.Hidden
        Me.btnSortClassUp.Visibility = Windows.Visibility.Hidden

        Me.btnSortDateDown.Visibility = Windows.Visibility.Hidden
        Me.btnSortDateUp.Visibility = Windows.Visibility.Hidden

        Me.btnSortEnteredDown.Visibility = Windows.Visibility.Hidden
        Me.btnSortEnteredUp.Visibility = Windows.Visibility.Hidden
    End Sub
    ''' <summary>
    ''' Shows the single arrow matching msSorting. "0" and any unrecognised code leave every arrow
    ''' hidden.
    ''' </summary>
    Private Sub SetSortButtonVisibility()
        Me.HideAllSortButtons()
        Select Case Me.msSorting
            Case "0"
                'everything off.
            Case "1"
                'type, smallest to biggest
                Me.btnSortTypeUp.Visibility = Windows.Visibility.Visible
            Case "2"
                'type, biggest to smallest
                Me.btnSortTypeDown.Visibility = Windows.Visibility.Visible
            Case "3"
                'class, smallest to biggest
                Me.btnSortClassUp.Visibility = Windows.Visibility.Visible
            Case "4"
                'class, biggest to smallest
                Me.btnSortClassDown.Visibility = Windows.Visibility.Visible
            Case "5"
                'document, smallest to biggest
                Me.btnSortDocumentUp.Visibility = Windows.Visibility.Visible
            Case "6"
                'document, biggest to smallest
                Me.btnSortDocumentDown.Visibility = Windows.Visibility.Visible
            Case "7"
                'date, smallest to biggest
                Me.btnSortDateUp.Visibility = Windows.Visibility.Visible
            Case "8"
                'date, biggest to smallest
                Me.btnSortDateDown.Visibility = Windows.Visibility.Visible
            Case "9"
                'entered, smallest to biggest
                Me.btnSortEnteredUp.Visibility = Windows.Visibility.Visible
            Case "10"
                'entered, biggest to smallest
                Me.btnSortEnteredDown.Visibility = Windows.Visibility.Visible
        End Select
    End Sub
    ''' <summary>
    ''' Cycles the type sort from unsorted or another column to "1", then "2", then "0". It is
    ''' skipped while the type popup is open, but CriteriaChanged is raised either way.
    ''' </summary>
    Private Sub SortTypeClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            If Not Me.tmrSelectionChanged Is Nothing Then
                Try
                    Me.tmrSelectionChanged.Stop()
                Catch ex As System.Exception
                    'do nothing
                End Try
                Try
                    Me.tmrSelectionChanged.Enabled = False
                Catch ex As System.Exception
                    'do nothing
                End Try
            End If
            Me.tmrSelectionChanged = Nothing
        Catch ex As System.Exception
            'do nothing
        End Try
        If Not Me.poType.IsOpen Then
            If Me.msSorting = "1" Then
                Me.msSorting = "2"
            ElseIf Me.msSorting = "2" Then
                Me.msSorting = "0"
            Else
                Me.msSorting = "1"
            End If
            Me.SetSortButtonVisibility()
        End If
        RaiseEvent CriteriaChanged()
    End Sub
    ''' <summary>
    ''' Cycles "5" then "6" then "0". Any other current code, including another column's, goes to
    ''' "5", for example "3" goes to "5".
    ''' </summary>
    Private Sub SortDocumentClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            If Not Me.tmrSelectionChanged Is Nothing Then
                Try
                    Me.tmrSelectionChanged.Stop()
                Catch ex As System.Exception
                    'do nothing
                End Try
                Try
                    Me.tmrSelectionChanged.Enabled = False
                Catch ex As System.Exception
                    'do nothing
                End Try
            End If
            Me.tmrSelectionChanged = Nothing
        Catch ex As System.Exception
            'do nothing
        End Try
        ' There is no popup check here, so the document sort always advances.
        If Me.msSorting = "5" Then
            Me.msSorting = "6"
        ElseIf Me.msSorting = "6" Then
            Me.msSorting = "0"
        Else
            Me.msSorting = "5"
        End If
        Me.SetSortButtonVisibility()
        RaiseEvent CriteriaChanged()
    End Sub
    Private Sub SortClassClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            If Not Me.tmrSelectionChanged Is Nothing Then
                Try
                    Me.tmrSelectionChanged.Stop()
                Catch ex As System.Exception
                    'do nothing
                End Try
                Try
                    Me.tmrSelectionChanged.Enabled = False
                Catch ex As System.Exception
                    'do nothing
                End Try
            End If
            Me.tmrSelectionChanged = Nothing
        Catch ex As System.Exception
            'do nothing
        End Try
        If Not Me.poClass.IsOpen Then
            If Me.msSorting = "3" Then
                Me.msSorting = "4"
            ElseIf Me.msSorting = "4" Then
                Me.msSorting = "0"
            Else
                Me.msSorting = "3"
            End If
            Me.SetSortButtonVisibility()
        End If
        RaiseEvent CriteriaChanged()
    End Sub
    ''' <summary>
    ''' Cycles "7" then "8" then "0", starting from "7" when another column was sorted.
    ''' </summary>
    Private Sub SortDateClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            If Not Me.tmrSelectionChanged Is Nothing Then
                Try
                    Me.tmrSelectionChanged.Stop()
                Catch ex As System.Exception
                    'do nothing
                End Try
                Try
                    Me.tmrSelectionChanged.Enabled = False
                Catch ex As System.Exception
                    'do nothing
                End Try
            End If
            Me.tmrSelectionChanged = Nothing
        Catch ex As System.Exception
            'do nothing
        End Try
        ' A filter popup left open is closed and applied first, so the sort still changes.
        LeavePopups()
        ' LeavePopups has just closed poClass, so this check sees the popup as closed.
        If Not Me.poClass.IsOpen Then
            If Me.msSorting = "7" Then
                Me.msSorting = "8"
            ElseIf Me.msSorting = "8" Then
                Me.msSorting = "0"
            Else
                Me.msSorting = "7"
            End If
            Me.SetSortButtonVisibility()
        End If
        RaiseEvent CriteriaChanged()
    End Sub
    Private Sub SortEnteredClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            If Not Me.tmrSelectionChanged Is Nothing Then
                Try
                    Me.tmrSelectionChanged.Stop()
                Catch ex As System.Exception
                    'do nothing
                End Try
                Try
                    Me.tmrSelectionChanged.Enabled = False
                Catch ex As System.Exception
                    'do nothing
                End Try
            End If
            Me.tmrSelectionChanged = Nothing
        Catch ex As System.Exception
            'do nothing
        End Try
        ' A filter popup left open is closed and applied first, so the sort still changes.
        LeavePopups()
        If Not Me.poClass.IsOpen Then
            If Me.msSorting = "9" Then
                Me.msSorting = "10"
            ElseIf Me.msSorting = "10" Then
                Me.msSorting = "0"
            Else
                Me.msSorting = "9"
            End If
            Me.SetSortButtonVisibility()
        End If
        RaiseEvent CriteriaChanged()
    End Sub
    ''' <summary>
    ''' Maps the combo index to an exclusion code: 0 gives "", 1 gives "O", 2 gives "A". Any other
    ''' index, including -1 when nothing is selected, also gives "".
    ''' </summary>
    Private Sub oEmailExclusions_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles oEmailExclusions.SelectionChanged
        Try
            If Not Me.tmrSelectionChanged Is Nothing Then
                Try
                    Me.tmrSelectionChanged.Stop()
                Catch ex As System.Exception
                    'do nothing
                End Try
                Try
                    Me.tmrSelectionChanged.Enabled = False
                Catch ex As System.Exception
                    'do nothing
                End Try
            End If
            Me.tmrSelectionChanged = Nothing
        Catch ex As System.Exception
            'do nothing
        End Try

        Select Case True
            Case Me.cbEmails.SelectedIndex = 0
                Me.EmailExclusions = ""
            Case Me.cbEmails.SelectedIndex = 1
                Me.EmailExclusions = "O"
            Case Me.cbEmails.SelectedIndex = 2
                Me.EmailExclusions = "A"
            Case Else
                Me.EmailExclusions = "" 'exclude nothing
        End Select
        RaiseEvent CriteriaChanged()
    End Sub
    ''' <summary>
    ''' Handling MouseDown on the four filter buttons keeps the window-level MouseDown, which calls
    ''' LeavePopups, from firing on the same press.
    ''' </summary>
    Private Sub btnFilterType_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles btnFilterType.MouseDown
        e.Handled = True
    End Sub
    Private Sub btnFilteredType_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles btnFilteredType.MouseDown
        e.Handled = True
    End Sub
    Private Sub btnFilterClass_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles btnFilterClass.MouseDown
        e.Handled = True
    End Sub
    Private Sub btnFilteredClass_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles btnFilteredClass.MouseDown
        e.Handled = True
    End Sub
    ''' <summary>
    ''' The popup closes and its ticks are applied as soon as the mouse leaves its content.
    ''' </summary>
    Private Sub TypeFilter_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles TypeFilter.MouseLeave
        Me.poType.IsOpen = False
        Me.ProcessTypeFilter()
    End Sub
    Private Sub ClassFilter_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles ClassFilter.MouseLeave
        Me.poClass.IsOpen = False
        Me.ProcessClassFilter()
    End Sub
#End Region
    ''' <summary>
    ''' Converting requires index 0 of cmbLinkToFile. The combo box is forced to 0 and made
    ''' unclickable and unfocusable, so a PDF row is never sent with link option 1.
    ''' </summary>
    Private Sub cbConvertToPDF_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cbConvertToPDF.Checked
        Me.cmbLinkToFile.SelectedIndex = 0 'file recipient can only be file if converting
        Me.cmbLinkToFile.IsHitTestVisible = False 'cannot select recipient
        Me.cmbLinkToFile.Focusable = False 'cannot select recipient
    End Sub
    Private Sub cbConvertToPDF_Unchecked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cbConvertToPDF.Unchecked
        Me.cmbLinkToFile.IsHitTestVisible = True 'can select recipient
        Me.cmbLinkToFile.Focusable = True 'can select recipient
    End Sub
    ''' <summary>
    ''' The reverse rule: any index other than 0 unchecks and disables conversion. Convert checked
    ''' therefore always goes with index 0.
    ''' </summary>
    Private Sub cmbLinkToFile_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmbLinkToFile.SelectionChanged
        If Me.cmbLinkToFile.SelectedIndex = 0 Then
            Me.cbConvertToPDF.IsEnabled = True
        Else
            Me.cbConvertToPDF.IsChecked = False
            Me.cbConvertToPDF.IsEnabled = False
        End If
    End Sub

#Region "Document folder code"
    ''' <summary>
    ''' The tree's arguments are ignored. It always gets the data set that ShowFolders cached, or
    ''' Nothing before the first load.
    ''' </summary>
    Private Sub dfControl_GetTreeView(ByVal MaintenanceMode As KHDocFolderTree.DocFolderMaintenanceMode, ByVal sKey As String, ByVal iFolderID As Integer, ByRef oDS As System.Data.DataSet) Handles dfControl.GetTreeView
        oDS = Me.moDocFolders
    End Sub
    ''' <summary>
    ''' CriteriaChanged comes first so the host can refill colAttachments for the new folder. The
    ''' list is then rebound to that collection.
    ''' </summary>
    Private Sub dfControl_SelectedFolderChanged(ByVal FolderID As Integer, ByVal FolderName As String, ByVal FolderPath As String) Handles dfControl.SelectedFolderChanged
        RaiseEvent CriteriaChanged()
        Me.lvCaseDocuments.ItemsSource = Me.colAttachments
    End Sub
    Private Sub gFolderView_MouseEnter(sender As System.Object, e As System.Windows.Input.MouseEventArgs) Handles gFolderView.MouseEnter
        ShowFolders()
    End Sub
    ''' <summary>
    ''' Swaps the collapsed placeholder for the tree, points the tree at the case with FolderID 0,
    ''' and fetches the data from the host. The reload itself is left to tmrLoadDocFolders.
    ''' </summary>
    Private Sub ShowFolders()
        Me.gFolderView.Visibility = Windows.Visibility.Collapsed
        Me.gdfControlContainer.Visibility = Windows.Visibility.Visible
        Me.dfControl.FolderID = 0
        Me.dfControl.KeyValue = Me.CaseRef
        ' moDocFolders is passed ByRef, so whatever data set the host's handler sets becomes the
        ' cache read by dfControl_GetTreeView.
        RaiseEvent GetDocFolderTree(Me.CaseRef, moDocFolders)

        If Not Me.tmrLoadDocFolders Is Nothing Then
            Me.tmrLoadDocFolders.Stop()
            Me.tmrLoadDocFolders.Enabled = False
            Me.tmrLoadDocFolders = Nothing
        End If
        ' Any pending reload is replaced, so repeated mouse entries within 100 ms cause just one
        ' reload.
        Me.tmrLoadDocFolders = New Windows.Forms.Timer
        Me.tmrLoadDocFolders.Interval = 100
        Me.tmrLoadDocFolders.Start()
    End Sub
    ''' <summary>
    ''' Only an unpinned tree collapses back to the placeholder when the mouse leaves the folder
    ''' panel.
    ''' </summary>
    Private Sub gDocFolderGrid_MouseLeave(sender As System.Object, e As System.Windows.Input.MouseEventArgs) Handles gDocFolderGrid.MouseLeave
        If Me.gFoldersPinOff.Visibility = Windows.Visibility.Visible Then
            Me.gdfControlContainer.Visibility = Windows.Visibility.Collapsed
            Me.gFolderView.Visibility = Windows.Visibility.Visible
        End If
    End Sub
    ''' <summary>
    ''' Toggles the pin and stores "on" or "off" under AddCaseAttachments_folderpin. The Loaded
    ''' handler reads it the next time the dialog opens.
    ''' </summary>
    Private Sub gFolderPinToggle_MouseLeftButtonUp(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles gFolderPinToggle.MouseLeftButtonUp
        If Me.gFoldersPinOff.Visibility = Windows.Visibility.Visible Then
            Me.gFoldersPinOn.Visibility = Windows.Visibility.Visible
            Me.gFoldersPinOff.Visibility = Windows.Visibility.Collapsed
        Else
            Me.gFoldersPinOff.Visibility = Windows.Visibility.Visible
            Me.gFoldersPinOn.Visibility = Windows.Visibility.Collapsed
        End If
        Dim oReg As Microsoft.Win32.RegistryKey = Globals.GetKHOUTLRegistryKey()

        If Me.gFoldersPinOff.Visibility = Windows.Visibility.Visible Then
            oReg.SetValue("AddCaseAttachments_folderpin", "off", Microsoft.Win32.RegistryValueKind.String)
        Else
            oReg.SetValue("AddCaseAttachments_folderpin", "on", Microsoft.Win32.RegistryValueKind.String)
        End If

    End Sub
#End Region
#Region "PDFZoomsetting changed code"
    ''' <summary>
    ''' Handler for the preview's zoom-changed event. It stores FitToWidth as "True" or "False", and
    ''' a non-zero zoom factor as text.
    ''' </summary>
    Private Sub PDFZoomSettingChanged()
        Dim oReg As Microsoft.Win32.RegistryKey = GetKHOUTLRegistryKey()
        oReg.SetValue("AddCaseAttachmentsZoomFit", Me.pvPreview.PDFFitToWidth.ToString)
        ' A zero factor is not written, so the last non-zero factor stays stored.
        If Not Me.pvPreview.PDFZoomFactor = 0 Then
            oReg.SetValue("AddCaseAttachmentsZoomFactor", Me.pvPreview.PDFZoomFactor.ToString)
        End If

    End Sub
    ''' <summary>
    ''' Called from the constructor. A missing fit value defaults to "True". The stored factor is
    ''' read only when fit-to-width ends up False.
    ''' </summary>
    Private Sub SetPreviewPDFZoom()
        Dim bValue As Boolean
        Dim oReg As Microsoft.Win32.RegistryKey = GetKHOUTLRegistryKey()
        bValue = True
        Try
            ' If parsing fails, Boolean.TryParse sets bValue to False and PDFFitToWidth is left
            ' unchanged. A stored value such as "yes" therefore falls through to the zoom factor
            ' branch.
            If Boolean.TryParse(oReg.GetValue("AddCaseAttachmentsZoomFit", "True"), bValue) Then
                Me.pvPreview.PDFFitToWidth = bValue
            End If
        Catch ex As System.Exception
            bValue = True
            Me.pvPreview.PDFFitToWidth = bValue
        End Try
        If bValue = False Then
            Dim dValue As Double = 100
            Try
                ' For example, stored "False" and "150" give fit off at zoom 150. A stored factor
                ' of 0 or one that does not parse turns fit-to-width back on.
                If Double.TryParse(oReg.GetValue("AddCaseAttachmentsZoomFactor", "100"), dValue) Then
                    If Not dValue = 0 Then
                        Me.pvPreview.PDFZoomFactor = dValue
                    Else
                        Me.pvPreview.PDFFitToWidth = True
                    End If
                Else
                    Me.pvPreview.PDFFitToWidth = True
                End If
            Catch ex As System.Exception
                Me.pvPreview.PDFFitToWidth = True
            End Try
        End If
        ' Attached only after the stored values are applied, so later zoom changes made by the
        ' user are saved by PDFZoomSettingChanged.
        AddHandler Me.pvPreview.PDFZoomSettingChanged, AddressOf PDFZoomSettingChanged
    End Sub

#End Region

End Class
