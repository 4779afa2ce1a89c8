''' <summary>
''' A WPF dialog lets the user move case associates into the To, CC and BCC lists of a
''' MailRecipientList that the caller supplies. The caller must set CurrentRecList and associateList
''' before the window loads, because Loaded binds the associate list view and fills the three
''' address boxes from CurrentRecList. Each move, by button or by double-click, removes the selected
''' associates' emails from the other two lists, adds them to the target list without
''' case-insensitive duplicates, redraws the boxes through SetTextBoxes and clears the selection.
''' msLastFocus records which recipient row last had focus, so a double-click goes to that row.
''' Edits go straight into CurrentRecList whichever way the window closes, and Cancelled only
''' reports whether OK closed it.
''' </summary>
Public Class SelectCaseAssociates

#Region "Property Declarations"

    ''' <summary>
    ''' The constructor sets this to True and only the OK button sets it to False, so closing the
    ''' window any other way reports it as cancelled.
    ''' </summary>
    Public Property Cancelled As Boolean

    ''' <summary>
    ''' Its three lists are changed in place, and SetTextBoxes reads it on Loaded, so it must be
    ''' assigned before the window is shown.
    ''' </summary>
    Public Property CurrentRecList As MailRecipientList
    ''' <summary>
    ''' Serves both as the list view's default ItemsSource and as the source that the search filter
    ''' scans.
    ''' </summary>
    Public Property associateList As List(Of LorroRix.CaseAssociate)

#End Region

#Region "WPF Dialog Level Processing & Logging"

    ''' <summary>
    ''' Set to Now.Ticks in the constructor, so the span measured on Closed covers construction
    ''' through closing.
    ''' </summary>
    Private mnDialogLoaded As Int64
    ''' <summary>
    ''' Reset on every mouse press and set True only when a left press comes within 0.2 seconds of
    ''' the previous one.
    ''' </summary>
    Private gbHeaderDoubleClicked As Boolean

    Private Sub SelectCaseAssociates_Closed(sender As Object, e As System.EventArgs) Handles Me.Closed
        Dim lnEndTime As Int64 = Now.Ticks
        Dim oSpan As New TimeSpan(lnEndTime - mnDialogLoaded)
        ' A tick is 100 nanoseconds, so a dialog left open for 3 minutes gives a span of
        ' 1,800,000,000 ticks, TotalMinutes 3, and is passed to Globals.DoAskToLog.
        If oSpan.TotalMinutes > 2 Then Globals.DoAskToLog(TypeName(Me), "Dialog ignored for " & oSpan.TotalMinutes.ToString & " minutes", Nothing)
    End Sub

    Private Sub SelectCaseAssociates_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Me.lvAssociates.ItemsSource = associateList
        SetTextBoxes()
    End Sub

    ''' <summary>
    ''' Rebuilds all three boxes from scratch each time. A separator is added only when the box
    ''' already has text, so the list ["a","b"] shows as "a; b" and an empty list leaves the box
    ''' blank.
    ''' </summary>
    Private Sub SetTextBoxes()
        Me.txtTo.Text = ""
        Me.txtCC.Text = ""
        Me.txtBCC.Text = ""

        For Each sAddress As String In CurrentRecList.ToList
            If Me.txtTo.Text <> "" Then
                Me.txtTo.Text = Me.txtTo.Text & "; "
            End If
            Me.txtTo.Text = Me.txtTo.Text & sAddress
        Next

        For Each sAddress As String In CurrentRecList.CCList
            If Me.txtCC.Text <> "" Then
                Me.txtCC.Text = Me.txtCC.Text & "; "
            End If
            Me.txtCC.Text = Me.txtCC.Text & sAddress
        Next

        For Each sAddress As String In CurrentRecList.BCCList
            If Me.txtBCC.Text <> "" Then
                Me.txtBCC.Text = Me.txtBCC.Text & "; "
            End If
            Me.txtBCC.Text = Me.txtBCC.Text & sAddress
        Next
    End Sub
    ''' <summary>
    ''' This sub-procedure allows the user of this window to drag it to a new position without the default windows themes
    ''' </summary>
    ''' <remarks></remarks>
    Private mnLastHeaderLeftButtonUp As Int64
    Private Sub SelectCaseAssociates_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseDown
        Dim lbDoubleClick As Boolean
        Me.gbHeaderDoubleClicked = False

        If e.LeftButton = System.Windows.Input.MouseButtonState.Pressed Then
            Dim lnNowTicks = Now.Ticks
            ' If the clock reads earlier than the stored press, the stored time is reset and the
            ' press is ignored, so it neither drags nor counts as a double-click.
            If lnNowTicks < mnLastHeaderLeftButtonUp Then
                mnLastHeaderLeftButtonUp = lnNowTicks
                Exit Sub
            End If
            ' 2,000,000 ticks is 0.2 seconds. Presses at T and at T + 1,500,000 make the second
            ' one a double-click, which skips DragMove.
            If (lnNowTicks - mnLastHeaderLeftButtonUp) < 2000000 Then lbDoubleClick = True
            mnLastHeaderLeftButtonUp = lnNowTicks
            If Not lbDoubleClick Then
                Me.DragMove()
            Else
                Me.gbHeaderDoubleClicked = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' Removes every case-insensitive match, not just the first. The index advances only when
    ''' nothing is removed, because RemoveAt shifts later items down. Removing "a" from
    ''' ["A","b","a"] gives ["b","a"], then ["b"].
    ''' </summary>
    Private Sub RemoveListItemFrom(ByVal colAddresses As List(Of String), ByVal sValue As String)
        Dim lnIX As Integer = 0
        While lnIX < (colAddresses.Count)
            If colAddresses.Item(lnIX).ToLower = sValue.ToLower Then
                colAddresses.RemoveAt(lnIX)
            Else
                lnIX = lnIX + 1
            End If
        End While

    End Sub
    ''' <summary>
    ''' Adds only when no entry matches case-insensitively, so an existing "Bob@X" stays as it is
    ''' and "bob@x" is not added again.
    ''' </summary>
    Private Sub AddListItemTo(ByVal colAddresses As List(Of String), ByVal sValue As String)
        For lnIX As Integer = 0 To (colAddresses.Count - 1)
            If colAddresses.Item(lnIX).ToLower = sValue.ToLower Then
                Exit Sub
            End If
        Next
        colAddresses.Add(sValue)

    End Sub
#End Region

#Region "Window Level Event Processing"


    ''' <summary>
    ''' Removing from CC and BCC before adding to To keeps each address in at most one of the three
    ''' lists. The selection is cleared after the redraw, so a second click does not move the same
    ''' associates again.
    ''' </summary>
    Private Sub btnTo_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnTo.Click
        Dim oAssociate As LorroRix.CaseAssociate

        For Each oAssociate In lvAssociates.SelectedItems
            RemoveListItemFrom(Me.CurrentRecList.CCList, oAssociate.Email)
            RemoveListItemFrom(Me.CurrentRecList.BCCList, oAssociate.Email)
            AddListItemTo(Me.CurrentRecList.ToList, oAssociate.Email)
        Next
        SetTextBoxes()

        lvAssociates.SelectedItems.Clear()
    End Sub

    ''' <summary>
    ''' Same move as the To button, with CC as the target list.
    ''' </summary>
    Private Sub btnCC_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnCC.Click
        Dim oAssociate As LorroRix.CaseAssociate

        For Each oAssociate In lvAssociates.SelectedItems
            RemoveListItemFrom(Me.CurrentRecList.ToList, oAssociate.Email)
            RemoveListItemFrom(Me.CurrentRecList.BCCList, oAssociate.Email)
            AddListItemTo(Me.CurrentRecList.CCList, oAssociate.Email)
        Next
        SetTextBoxes()

        lvAssociates.SelectedItems.Clear()
    End Sub

    ''' <summary>
    ''' Same move as the To button, with BCC as the target list.
    ''' </summary>
    Private Sub btnBCC_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnBCC.Click
        Dim oAssociate As LorroRix.CaseAssociate

        For Each oAssociate In lvAssociates.SelectedItems
            RemoveListItemFrom(Me.CurrentRecList.ToList, oAssociate.Email)
            RemoveListItemFrom(Me.CurrentRecList.CCList, oAssociate.Email)
            AddListItemTo(Me.CurrentRecList.BCCList, oAssociate.Email)
        Next
        SetTextBoxes()

        lvAssociates.SelectedItems.Clear()
    End Sub
    ''' <summary>
    ''' Holds "TO", "CC", "BCC" or the initial empty string, and is read only by the list view
    ''' double-click.
    ''' </summary>
    Private msLastFocus As String = ""
    ''' <summary>
    ''' Empties only the To list and leaves CC and BCC as they are. It also marks To as the last
    ''' focused row.
    ''' </summary>
    Private Sub btnToClear_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnToClear.Click
        msLastFocus = "TO"
        Me.CurrentRecList.ToList.Clear()
        SetTextBoxes()
    End Sub

    ''' <summary>
    ''' Empties only the CC list and marks CC as the last focused row.
    ''' </summary>
    Private Sub btnCCClear_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnCCClear.Click
        msLastFocus = "CC"
        Me.CurrentRecList.CCList.Clear()
        SetTextBoxes()
    End Sub

    ''' <summary>
    ''' Empties only the BCC list and marks BCC as the last focused row.
    ''' </summary>
    Private Sub btnBCCClear_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnBCCClear.Click
        msLastFocus = "BCC"
        Me.CurrentRecList.BCCList.Clear()
        SetTextBoxes()
    End Sub

    ''' <summary>
    ''' Closing raises Closed, which runs the open-time check.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        Cancelled = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' Changes were already written to CurrentRecList, so OK only changes the reported result.
    ''' </summary>
    Private Sub btnOk_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnOk.Click
        Cancelled = False
        Me.Close()
    End Sub

#End Region

#Region "Box and List Controls event Processing"

    ''' <summary>
    ''' The focus handlers record which row the user last touched, whether through its move button,
    ''' its clear button or its text box.
    ''' </summary>
    Private Sub btnTo_GotFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnTo.GotFocus
        msLastFocus = "TO"
    End Sub

    Private Sub btnToClearImg_GotFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnToClearImg.GotFocus
        msLastFocus = "TO"
    End Sub

    Private Sub btnCC_GotFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnCC.GotFocus
        msLastFocus = "CC"
    End Sub
    Private Sub btnCCClearImg_GotFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnCCClearImg.GotFocus
        msLastFocus = "CC"
    End Sub
    Private Sub btnBCC_GotFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnBCC.GotFocus
        msLastFocus = "BCC"
    End Sub

    Private Sub btnBCCClearImg_GotFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnBCCClearImg.GotFocus
        msLastFocus = "BCC"
    End Sub

    Private Sub txtTo_GotFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles txtTo.GotFocus
        msLastFocus = "TO"
    End Sub
    Private Sub txtCC_GotFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles txtCC.GotFocus
        msLastFocus = "CC"
    End Sub
    Private Sub txtBCC_GotFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles txtBCC.GotFocus
        msLastFocus = "BCC"
    End Sub

    ''' <summary>
    ''' Moves the selection into the list of the last focused row. When nothing has had focus yet
    ''' (empty string) or the row is "TO", Case Else sends the selection to To.
    ''' </summary>
    Private Sub lvAssociates_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lvAssociates.MouseDoubleClick
        Dim oAssociate As LorroRix.CaseAssociate

        Select Case msLastFocus
            Case "CC"
                For Each oAssociate In lvAssociates.SelectedItems
                    RemoveListItemFrom(Me.CurrentRecList.ToList, oAssociate.Email)
                    RemoveListItemFrom(Me.CurrentRecList.BCCList, oAssociate.Email)
                    AddListItemTo(Me.CurrentRecList.CCList, oAssociate.Email)
                Next
                SetTextBoxes()

                lvAssociates.SelectedItems.Clear()
            Case "BCC"
                For Each oAssociate In lvAssociates.SelectedItems
                    RemoveListItemFrom(Me.CurrentRecList.ToList, oAssociate.Email)
                    RemoveListItemFrom(Me.CurrentRecList.CCList, oAssociate.Email)
                    AddListItemTo(Me.CurrentRecList.BCCList, oAssociate.Email)
                Next
                SetTextBoxes()

                lvAssociates.SelectedItems.Clear()
            Case Else
                For Each oAssociate In lvAssociates.SelectedItems
                    RemoveListItemFrom(Me.CurrentRecList.CCList, oAssociate.Email)
                    RemoveListItemFrom(Me.CurrentRecList.BCCList, oAssociate.Email)
                    AddListItemTo(Me.CurrentRecList.ToList, oAssociate.Email)
                Next
                SetTextBoxes()

                lvAssociates.SelectedItems.Clear()
        End Select
    End Sub

#End Region
    ''' <summary>
    ''' The case label is stored in LabelHelper before the title is built, because the title reads
    ''' GlobalCaseLabel back from there.
    ''' </summary>
    Sub New(ByVal sCaseLabel As String)

        Me.mnDialogLoaded = Now.Ticks

        LabelHelper.GlobalCaseLabel = sCaseLabel
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        Me.Title = "Select " & LabelHelper.GlobalCaseLabel & " " & LabelHelper.GlobalAssociateLabel & "s"
        ' Defaults the result to cancelled until OK is pressed.
        Me.Cancelled = True
    End Sub

    ''' <summary>
    ''' Whitespace-only text shows the full list again. Otherwise an associate is kept if the
    ''' trimmed text appears anywhere in Name, Code, Email or FullName, ignoring case under the
    ''' current culture. bFound ensures each associate is added at most once.
    ''' </summary>
    Private Sub txtSearch_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles txtSearch.TextChanged
        If txtSearch.Text.Trim = "" Then
            lvAssociates.ItemsSource = associateList
        Else
            Dim searchList As New List(Of CaseAssociate)
            Dim bFound As Boolean

            ' A new list is built on every keystroke in associateList order, so the full list
            ' itself is never filtered in place.
            For Each oAssociate In associateList
                bFound = False

                If oAssociate.Name.IndexOf(txtSearch.Text.Trim, 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                    searchList.Add(oAssociate)
                    bFound = True
                End If
                If Not bFound Then
                    If oAssociate.Code.IndexOf(txtSearch.Text.Trim, 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                        searchList.Add(oAssociate)
                        bFound = True
                    End If
                End If
                If Not bFound Then
                    If oAssociate.Email.IndexOf(txtSearch.Text.Trim, 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                        searchList.Add(oAssociate)
                        bFound = True
                    End If
                End If
                If Not bFound Then
                    If oAssociate.FullName.IndexOf(txtSearch.Text.Trim, 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                        searchList.Add(oAssociate)
                        bFound = True
                    End If
                End If
            Next
            lvAssociates.ItemsSource = searchList
        End If
    End Sub

    ''' <summary>
    ''' Setting the text raises TextChanged, and the blank text there rebinds the full
    ''' associateList.
    ''' </summary>
    Private Sub btnClear_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnClear.Click
        txtSearch.Text = ""
    End Sub
End Class
