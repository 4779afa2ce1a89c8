' Shows a case's suspicious recipient addresses and lets the user clear each one by linking a
' suggested associate, creating an associate through a popup, or adding a client contact. The
' window does no data work itself: it raises SuggestedCaseAssociateSelected, QuickCaseAssociate
' and LoadAssociateNames, and the host's handlers report back through ByRef flags or by filling
' the passed address. On success the resolved address is removed from SuspiciousAddresses and the
' list is rebound; once the list is empty, Cancelled is set False and the window closes. A shared
' WinForms timer delays reloads of the new-associate name list.
Imports System.Windows.Threading
Imports System.Windows.Media
Imports System.Timers
Imports System
Imports System.Windows.Forms
Public Class PleaseCheckRecipients


    ''' <summary>
    ''' Set when the window object is constructed, not when it is shown, and used in Closed to
    ''' measure how long the dialog stayed open.
    ''' </summary>
    Private mnDialogLoaded As Long = DateTime.Now.Ticks
    ''' <summary>
    ''' Last state that was not Minimized, restored by DoNotLetMeMinimize.
    ''' </summary>
    Private moLastWindowstate As WindowState = WindowState.Normal
    ''' <summary>
    ''' The constructor sets this True, so the caller sees False only after OK or after every
    ''' address has been resolved.
    ''' </summary>
    Public Property Cancelled As Boolean
    Public Property CaseCode As String
    Public Property CaseDescription As String
    Public Property SuspiciousAddresses As List(Of SuspiciousEmailAddress)
    ''' <summary>
    ''' bSuccess is ByRef and starts False, so with no handler attached, or a handler that leaves it
    ''' alone, the action counts as failed.
    ''' </summary>
    Public Event SuggestedCaseAssociateSelected(CaseCode As String, oSug As CaseAssociateSuggestion, ByRef bSuccess As Boolean)
    ''' <summary>
    ''' After raising this, the code binds oSuspiciousAddress.AssociateNames at once, so a handler
    ''' must fill that list before it returns.
    ''' </summary>
    Public Event LoadAssociateNames(oSuspiciousAddress As SuspiciousEmailAddress, ByVal sSortBy As String, ByVal nSortOrder As SuspiciousEmailAddress.PreferredSortOrder, ByVal sSearch As String, ByVal nMaxResults As Integer, ByVal sCaseCode As String, nLinkedToCase As SuspiciousEmailAddress.LinkedToCaseTypes)
    Public Event QuickCaseAssociate(sName As String, sForename As String, sSurname As String, sAddress As String, sCode As String, sEmail As String, sCaseCode As String, sType As String, ByRef bSuccess As Boolean)

    Public Property oTypes As List(Of AssociateType)
    Public Property AllowNewAssociate As Boolean
    Public Property msDBVersion As String


    ''' <summary>
    ''' Because the field is WithEvents, assigning a new Timer moves the Tick handler onto it, and
    ''' setting it to Nothing detaches the old one, so a replaced timer cannot fire.
    ''' </summary>
    Private WithEvents dtCANewTextSearch As System.Windows.Forms.Timer


    ''' <summary>
    ''' Ticks are 100 ns units. For example, a dialog left open for 150 seconds gives TotalMinutes
    ''' 2.5, which is over 2, so the user is asked whether to log it.
    ''' </summary>
    Private Sub PleaseCheckRecipients_Closed(sender As Object, e As System.EventArgs) Handles Me.Closed
        Dim nTime As Long = DateTime.Now.Ticks
        Dim oSpan As New TimeSpan(nTime - mnDialogLoaded)

        If oSpan.TotalMinutes > 2 Then
            'Ask if the user wishes to log this event
            Globals.DoAskToLog(TypeName(Me), "Dialog ignored for " & oSpan.TotalMinutes.ToString & " minutes", Nothing)
        End If
    End Sub

    ''' <summary>
    ''' The list is bound to the same List instance the caller supplied, so later removals change
    ''' the caller's list too.
    ''' </summary>
    Private Sub PleaseCheckRecipients_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Globals.DisableMinimizeButton(Me)
        Me.lblCaseCode.Text = Me.CaseCode
        Me.lblCaseDescription.Text = Me.CaseDescription
        Me.lvAddresses.ItemsSource = SuspiciousAddresses
    End Sub

    ''' <summary>
    ''' Cancelled is left as the constructor set it (True).
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        Close()
    End Sub

    Private Sub btnOk_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnOk.Click
        Me.Cancelled = False
        Close()
    End Sub

    ''' <summary>
    ''' sender is typed Object, so sender.DataContext is late-bound. The Try exits quietly if the
    ''' sender has no such member. Only addresses that have suggestions open the suggestion popup;
    ''' AddNewCaseAssociate handles the rest.
    ''' </summary>
    Private Sub AddSuggestedCaseAssociate(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim oAddress As SuspiciousEmailAddress = Nothing

        If sender Is Nothing Then Exit Sub

        Try
            If sender.DataContext Is Nothing Then Exit Sub
        Catch
            Exit Sub
        End Try

        oAddress = TryCast(sender.DataContext, SuspiciousEmailAddress)
        If oAddress Is Nothing Then Exit Sub

        If oAddress.oSuggestions Is Nothing Then Exit Sub
        If oAddress.oSuggestions.Count = 0 Then Exit Sub

        ' Selecting the row matters: the success paths find the address to remove by comparing
        ' with lvAddresses.SelectedItem.
        Me.lvAddresses.SelectedItem = oAddress
        Me.lvCASugg.ItemsSource = oAddress.oSuggestions
        Me.tbCASugg.Text = oAddress.Address
        Me.poCASugg.IsOpen = True
    End Sub

    ''' <summary>
    ''' Double-clicking a suggestion does the same as the popup's OK button. e.OriginalSource is the
    ''' clicked element, and its DataContext is the row's suggestion.
    ''' </summary>
    Private Sub lvCASugg_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lvCASugg.MouseDoubleClick
        Dim oSug As CaseAssociateSuggestion = Nothing
        Dim bSuccess As Boolean = False

        If e Is Nothing Then Exit Sub
        If e.OriginalSource Is Nothing Then Exit Sub

        Try
            If e.OriginalSource.DataContext Is Nothing Then Exit Sub
        Catch
            Exit Sub
        End Try

        oSug = TryCast(e.OriginalSource.DataContext, CaseAssociateSuggestion)
        If oSug Is Nothing Then Exit Sub

        bSuccess = False
        RaiseEvent SuggestedCaseAssociateSelected(Me.CaseCode, oSug, bSuccess)

        If bSuccess = True Then
            Dim nStart As Integer = 0
            Dim nEnd As Integer = Me.SuspiciousAddresses.Count()

            ' Removes every reference-equal copy of the selected address. nEnd shrinks instead of
            ' nStart growing, so the item shifted into the freed slot is checked too. Example:
            ' [A,B,A] with A selected → remove at 0 → [B,A]; keep B; remove at 1 → [B].
            While nStart < nEnd
                If SuspiciousAddresses.Item(nStart) Is lvAddresses.SelectedItem Then
                    SuspiciousAddresses.RemoveAt(nStart)
                    nEnd -= 1
                Else
                    nStart += 1
                End If
            End While
            ' An emptied list means every address is resolved, so this counts as OK.
            If Me.SuspiciousAddresses.Count = 0 Then
                Me.Cancelled = False
                Me.Close()
            End If
            ' List(Of T) raises no change notifications, so clearing and resetting ItemsSource is
            ' what makes the ListView show the removal.
            lvAddresses.ItemsSource = Nothing
            lvAddresses.ItemsSource = SuspiciousAddresses
        End If
    End Sub

    ''' <summary>
    ''' Needs exactly one selected suggestion; otherwise nothing happens. The success handling
    ''' matches the double-click path.
    ''' </summary>
    Private Sub btnCCLinkOk_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnCCLinkOk.Click
        Dim oSug As CaseAssociateSuggestion = Nothing
        Dim bSuccess As Boolean = False

        If lvCASugg.SelectedItems Is Nothing Then Exit Sub
        If lvCASugg.SelectedItems.Count <> 1 Then Exit Sub

        oSug = TryCast(Me.lvCASugg.SelectedItem, CaseAssociateSuggestion)
        If oSug Is Nothing Then Exit Sub

        bSuccess = False
        RaiseEvent SuggestedCaseAssociateSelected(Me.CaseCode, oSug, bSuccess)

        If bSuccess = True Then
            Dim nStart As Integer = 0
            Dim nEnd As Integer = Me.SuspiciousAddresses.Count()

            While nStart < nEnd
                If SuspiciousAddresses.Item(nStart) Is lvAddresses.SelectedItem Then
                    SuspiciousAddresses.RemoveAt(nStart)
                    nEnd -= 1
                Else
                    nStart += 1
                End If
            End While
            If Me.SuspiciousAddresses.Count = 0 Then
                Me.Cancelled = False
                Me.Close()
            End If
            lvAddresses.ItemsSource = Nothing
            lvAddresses.ItemsSource = SuspiciousAddresses
        End If
    End Sub


''' <summary>
''' Closes the suggestion popup without changing any address.
''' </summary>
Private Sub btnCCLinkCancel_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnCCLinkCancel.Click
        Me.poCASugg.IsOpen = False
    End Sub

    ''' <summary>
    ''' Runs only for addresses with no suggestions (Nothing or empty). Clearing lvCANew before
    ''' ProcessSelectedCaseAssociateName leaves the type combo with no selection.
    ''' </summary>
    Private Sub AddNewCaseAssociate(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim oAddress As SuspiciousEmailAddress = Nothing

        If sender Is Nothing Then Exit Sub

        Try
            If sender.DataContext Is Nothing Then Exit Sub
        Catch
            Exit Sub
        End Try

        oAddress = TryCast(sender.DataContext, SuspiciousEmailAddress)
        If oAddress Is Nothing Then Exit Sub

        If oAddress.oSuggestions IsNot Nothing Then
            If oAddress.oSuggestions.Count > 0 Then Exit Sub
        End If

        Me.lvAddresses.SelectedItem = oAddress

        lvCANew.ItemsSource = Nothing
        ProcessSelectedCaseAssociateName()
        cmCANewAssociatetype.ItemsSource = Me.oTypes

        Me.tbCANew.Text = oAddress.Address

        ' The email box is prefilled with the address. On save its text must still match the
        ' address, ignoring case, for the row to be removed.
        Me.tbCANewConEmail.Text = oAddress.Address

        ' These small offsets suit the collapsed popup; the Checked handler moves it further to
        ' fit the expanded name list.
        Me.poCANew.HorizontalOffset = -50
        Me.poCANew.VerticalOffset = -25
        ' If the box was checked, this fires Unchecked, which collapses the list and schedules a
        ' reload.
        Me.cbCANewAddProf.IsChecked = False
        Me.poCANew.IsOpen = True

    End Sub

    Private Sub cbCANewAddProf_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles cbCANewAddProf.Checked
        Dim eLinkedToCase As SuspiciousEmailAddress.LinkedToCaseTypes
        Dim oSelected As SuspiciousEmailAddress = Nothing

        If lvAddresses.SelectedItems Is Nothing Then Exit Sub
        If lvAddresses.SelectedItems.Count = 0 Then Exit Sub

        oSelected = TryCast(lvAddresses.SelectedItem, SuspiciousEmailAddress)
        If oSelected Is Nothing Then Exit Sub


        ' The three-state filter maps as follows: indeterminate (Nothing) gives All, True gives
        ' LinkedToCase, False gives NotLinkedToCase. At most 200 names are requested, sorted
        ' ascending with an empty sort key.
        If (cbCANewLinked.IsChecked Is Nothing) = True Then
            eLinkedToCase = SuspiciousEmailAddress.LinkedToCaseTypes.All
        ElseIf (cbCANewLinked.IsChecked = True) = True Then
            eLinkedToCase = SuspiciousEmailAddress.LinkedToCaseTypes.LinkedToCase
        Else
            eLinkedToCase = SuspiciousEmailAddress.LinkedToCaseTypes.NotLinkedToCase
        End If

        RaiseEvent LoadAssociateNames(oSelected, "", SuspiciousEmailAddress.PreferredSortOrder.Ascending, tbCANewSearch.Text, 200, Me.CaseCode, eLinkedToCase)

        Me.lvCANew.ItemsSource = oSelected.AssociateNames

        Me.poCANew.HorizontalOffset = -150
        Me.poCANew.VerticalOffset = -175
        Me.gCANewList.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' Schedules a 50 ms tick instead of clearing directly. The tick sees the box unchecked, clears
    ''' lvCANew and resets the type combo.
    ''' </summary>
    Private Sub cbCANewAddProf_Unchecked(sender As Object, e As System.Windows.RoutedEventArgs) Handles cbCANewAddProf.Unchecked
        Me.gCANewList.Visibility = Windows.Visibility.Collapsed
        Me.poCANew.HorizontalOffset = -50
        Me.poCANew.VerticalOffset = -25

        If Not (dtCANewTextSearch Is Nothing) Then
            dtCANewTextSearch.Stop()
            dtCANewTextSearch = Nothing
        End If
        dtCANewTextSearch = New System.Windows.Forms.Timer()
        dtCANewTextSearch.Interval = 50
        dtCANewTextSearch.Start()
    End Sub

    ''' <summary>
    ''' Each keystroke throws away the pending timer and starts a 600 ms one, so a reload runs only
    ''' after a pause. Typing three letters 200 ms apart gives one reload, 600 ms after the last
    ''' letter.
    ''' </summary>
    Private Sub tbCANewSearch_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles tbCANewSearch.TextChanged
        If Not (dtCANewTextSearch Is Nothing) Then
            dtCANewTextSearch.Stop()
            dtCANewTextSearch = Nothing
        End If
        dtCANewTextSearch = New System.Windows.Forms.Timer()
        dtCANewTextSearch.Interval = 600
        dtCANewTextSearch.Start()
    End Sub

    ''' <summary>
    ''' The timer is stopped and dropped first, so each scheduled reload fires only once.
    ''' </summary>
    Private Sub dtCANewTextSearch_Tick(sender As Object, e As System.EventArgs) Handles dtCANewTextSearch.Tick
        If Not (dtCANewTextSearch Is Nothing) Then
            dtCANewTextSearch.Stop()
            dtCANewTextSearch = Nothing
        End If

        ' IsChecked is nullable. When it is Nothing, this comparison yields Nothing, which If
        ' treats as False, so an indeterminate box falls through to a reload.
        If cbCANewAddProf.IsChecked = False Then
            lvCANew.ItemsSource = Nothing
            ProcessSelectedCaseAssociateName()
            Exit Sub
        End If

        If lvAddresses.SelectedItems Is Nothing Then Exit Sub
        If lvAddresses.SelectedItems.Count = 0 Then Exit Sub

        Dim oSelected As SuspiciousEmailAddress = TryCast(lvAddresses.SelectedItem, SuspiciousEmailAddress)
        If oSelected Is Nothing Then Exit Sub

        Dim eLinkedToCase As SuspiciousEmailAddress.LinkedToCaseTypes

        If (cbCANewLinked.IsChecked Is Nothing) = True Then
            eLinkedToCase = SuspiciousEmailAddress.LinkedToCaseTypes.All
        ElseIf (cbCANewLinked.IsChecked = True) = True Then
            eLinkedToCase = SuspiciousEmailAddress.LinkedToCaseTypes.LinkedToCase
        Else
            eLinkedToCase = SuspiciousEmailAddress.LinkedToCaseTypes.NotLinkedToCase
        End If

        RaiseEvent LoadAssociateNames(oSelected, "", SuspiciousEmailAddress.PreferredSortOrder.Ascending, tbCANewSearch.Text, 200, Me.CaseCode, eLinkedToCase)

        Me.lvCANew.ItemsSource = oSelected.AssociateNames
    End Sub

    ''' <summary>
    ''' All three states of the linked filter go through the same 50 ms delay and the Tick handler,
    ''' so the reload logic lives in one place.
    ''' </summary>
    Private Sub cbCANewLinked_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles cbCANewLinked.Checked, cbCANewLinked.Unchecked, cbCANewLinked.Indeterminate
        If dtCANewTextSearch Is Nothing = False Then
            dtCANewTextSearch.Stop()
            dtCANewTextSearch = Nothing
        End If
        dtCANewTextSearch = New System.Windows.Forms.Timer()
        dtCANewTextSearch.Interval = 50
        dtCANewTextSearch.Start()
    End Sub

    Private Sub lvCANew_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles lvCANew.SelectionChanged
        ProcessSelectedCaseAssociateName()
    End Sub

    ''' <summary>
    ''' Keeps the type combo in step with the selected name. The combo is set to the item whose
    ''' TypeCode matches the name's AssociateTypeCode, ignoring case, or to -1 when nothing is
    ''' selected or nothing matches.
    ''' </summary>
    Private Sub ProcessSelectedCaseAssociateName()
        If lvCANew.lvItems Is Nothing Then
            cmCANewAssociatetype.SelectedIndex = -1
            Exit Sub
        End If

        If lvCANew.lvItems.SelectedItems Is Nothing Then
            cmCANewAssociatetype.SelectedIndex = -1
            Exit Sub
        End If
        If lvCANew.lvItems.SelectedItems.Count = 0 Then
            cmCANewAssociatetype.SelectedIndex = -1
            Exit Sub
        End If

        Dim oName As AssociateName = TryCast(lvCANew.lvItems.SelectedItem, AssociateName)
        If oName Is Nothing Then
            cmCANewAssociatetype.SelectedIndex = -1
            Exit Sub
        End If
        ' Example: a name with code "CLI" and types at indices 0–3 with the third coded "cli"
        ' gives SelectedIndex 2.
        For nCurIndex As Integer = 0 To cmCANewAssociatetype.Items.Count - 1
            Dim oType As AssociateType = TryCast(cmCANewAssociatetype.Items(nCurIndex), AssociateType)
            If oType.TypeCode.ToLower = oName.AssociateTypeCode.ToLower Then
                cmCANewAssociatetype.SelectedIndex = nCurIndex
                Exit Sub
            End If

        Next

        cmCANewAssociatetype.SelectedIndex = -1
    End Sub

    Private Sub btnCANewCancel_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnCANewCancel.Click
        Me.poCANew.IsOpen = False
    End Sub

    ''' <summary>
    ''' A type is always required. When an existing name is being linked, that name's Code is sent
    ''' as sCode; otherwise sCode stays empty.
    ''' </summary>
    Private Sub btnCANewOk_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnCANewOk.Click
        Dim sAssCode As String = ""

        If cmCANewAssociatetype.SelectedIndex = -1 Then Exit Sub
        If cmCANewAssociatetype.SelectedItem Is Nothing Then Exit Sub
        Dim oType As AssociateType = TryCast(cmCANewAssociatetype.SelectedItem, AssociateType)
        If oType Is Nothing Then Exit Sub

        ' A Nothing IsChecked is treated as False here, so no name is required.
        If cbCANewAddProf.IsChecked Then
            If lvCANew.lvItems Is Nothing Then Exit Sub
            If lvCANew.lvItems.SelectedItems Is Nothing Then Exit Sub
            If lvCANew.lvItems.SelectedItems.Count = 0 Then Exit Sub

            Dim oName As AssociateName = TryCast(lvCANew.lvItems.SelectedItem, AssociateName)
            If oName Is Nothing Then Exit Sub

            sAssCode = oName.Code
        End If

        Dim bSuccess As Boolean
        RaiseEvent QuickCaseAssociate(tbCANewConName.Text, tbCANewConForename.Text, tbCANewConSurname.Text, tbCANewConAddress.Text, sAssCode, tbCANewConEmail.Text, Me.CaseCode, oType.TypeCode, bSuccess)

        If bSuccess = True Then

            Dim nStart As Integer = 0
            Dim nEnd As Integer = Me.SuspiciousAddresses.Count()

            While nStart < nEnd

                Dim oSuspiciousAddress As SuspiciousEmailAddress = Me.SuspiciousAddresses.Item(nStart)
                If oSuspiciousAddress Is lvAddresses.SelectedItem Then
                    If oSuspiciousAddress.Address.ToLower = tbCANewConEmail.Text.ToLower Then
                        SuspiciousAddresses.RemoveAt(nStart)
                        nEnd -= 1
                    Else
                        nStart += 1
                    End If
                Else
                    nStart += 1
                End If

            End While

            If Me.SuspiciousAddresses.Count = 0 Then
                Me.Cancelled = False
                Me.Close()
            End If
            lvAddresses.ItemsSource = Nothing
            lvAddresses.ItemsSource = SuspiciousAddresses
        Else
            ' Shows msDBVersion so the user can report which database the add failed against.
            MsgBox("The system was not able to add the new Associate" & vbCrLf & vbCrLf & "You may still be able to use Evlavel to add Associates" & vbCrLf & vbCrLf & "Database Version: " & Me.msDBVersion, MsgBoxStyle.Information, "Cannot add associate")
        End If

        Return
    End Sub

    ''' <summary>
    ''' The shared label and flag are set before InitializeComponent, so they are already in place
    ''' while the XAML loads.
    ''' </summary>
    Public Sub New(sCaseLabel As String, bCanAddClientContact As Boolean)

        LabelHelper.GlobalCaseLabel = sCaseLabel
        Globals.CanAddClientContact = bCanAddClientContact
        ' This call is required by the designer.
        InitializeComponent()
        ' Replace is case-sensitive: the warning swaps lowercase "case" for the lowercased label,
        ' and the other two swap "Case" for the label as given.
        tbWarningDetails.Text = tbWarningDetails.Text.Replace("case", sCaseLabel.ToLower)
        tbCaseLabel.Text = tbCaseLabel.Text.Replace("Case", sCaseLabel)
        cbCANewLinked.Content = cbCANewLinked.Content.ToString.Replace("Case", sCaseLabel)
        ' Default outcome, cleared only by OK or by resolving every address.
        Me.Cancelled = True

    End Sub

    ''' <summary>
    ''' Undoes a minimize by restoring the last recorded state; any other state change is recorded.
    ''' </summary>
    Private Sub DoNotLetMeMinimize(sender As Object, e As EventArgs)
        If Me.WindowState = Windows.WindowState.Minimized Then
            Me.WindowState = moLastWindowstate

            Exit Sub
        End If
        moLastWindowstate = Me.WindowState
    End Sub


    ''' <summary>
    ''' Walks two visual parents up from the clicked element to reach the GridViewRowPresenter,
    ''' whose Content is the row's suggestion.
    ''' </summary>
    Private Sub ChangeContactType(sender As Object, e As System.Windows.RoutedEventArgs)
        If lvCASugg Is Nothing Then Exit Sub
        Dim oParent As Object = Nothing
        Dim grdvRowPres As System.Windows.Controls.GridViewRowPresenter = Nothing
        Dim oNew As ChangeAssociateType = Nothing
        Dim oData As Object = Nothing
        Dim lItems As List(Of CaseAssociateSuggestion) = Nothing
        Dim nCount As Integer
        Dim nSelectedIndex As Integer

        oParent = sender
        If oParent Is Nothing Then Exit Sub
        oParent = VisualTreeHelper.GetParent(sender)
        If oParent Is Nothing Then Exit Sub
        oParent = VisualTreeHelper.GetParent(oParent)
        If oParent Is Nothing Then Exit Sub

        grdvRowPres = TryCast(oParent, Windows.Controls.GridViewRowPresenter)

        If grdvRowPres Is Nothing = True Then
            Exit Sub
        End If

        If grdvRowPres.Content Is Nothing = True Then Exit Sub

        Dim oSug As CaseAssociateSuggestion = Nothing
        oSug = TryCast(grdvRowPres.Content, CaseAssociateSuggestion)
        If oSug Is Nothing Then Exit Sub

        ' Finds the suggestion's position by reference so the selection can be restored after
        ' rebinding. If it is not found, or the source is not a List, it stays -1.
        lItems = TryCast(lvCASugg.ItemsSource, List(Of CaseAssociateSuggestion))
        nSelectedIndex = -1
        If lItems Is Nothing = False Then
            nCount = lItems.Count
            nSelectedIndex = 0
            While nSelectedIndex <> nCount
                If lItems.Item(nSelectedIndex) Is oSug = True Then Exit While
                nSelectedIndex += 1
            End While

            If nSelectedIndex = nCount Then nSelectedIndex = -1
        End If

        oNew = New ChangeAssociateType(KHWPFMatSearch.Globals.AssociateLabel)

        oNew.oTypes = oTypes
        oNew.Owner = System.Windows.Window.GetWindow(Me)
        oNew.oSug = oSug
        ' StaysOpen is True while the modal dialog has focus, so the suggestion popup is not
        ' dismissed.
        Me.poCASugg.StaysOpen = True
        oData = lvCASugg.ItemsSource

        oNew.ShowDialog()
        Me.poCASugg.StaysOpen = False

        ' Rebinding the same list makes the ListView show the type changed in the dialog.
        lvCASugg.ItemsSource = Nothing
        lvCASugg.ItemsSource = oData

        If nSelectedIndex > -1 Then
            lvCASugg.UnselectAll()
            lvCASugg.SelectedIndex = nSelectedIndex
        End If

        oNew = Nothing

        Exit Sub

    End Sub

    ''' <summary>
    ''' Opens the client-contact dialog, passing the case code, 0 and the address. Unless it is
    ''' cancelled, the address is removed from the list behind lvAddresses, which is the same List
    ''' as SuspiciousAddresses.
    ''' </summary>
    Private Sub AddClientContact(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim oSuspiciousAddress As SuspiciousEmailAddress = Nothing

        If sender Is Nothing Then Exit Sub

        Try
            If sender.DataContext Is Nothing Then Exit Sub
        Catch
            Exit Sub
        End Try

        oSuspiciousAddress = TryCast(sender.DataContext, SuspiciousEmailAddress)
        If oSuspiciousAddress Is Nothing Then Exit Sub

        Dim oNewContact As KHClientContactMaintenance.KHMaintainClientContact = Nothing
        oNewContact = New KHClientContactMaintenance.KHMaintainClientContact(Me.CaseCode, 0, oSuspiciousAddress.Address)
        oNewContact.Owner = System.Windows.Window.GetWindow(Me)
        oNewContact.ShowDialog()

        If oNewContact.Cancelled = True Then
            oNewContact = Nothing
            Exit Sub
        End If

        oNewContact = Nothing

        Dim oColl As List(Of SuspiciousEmailAddress) = TryCast(lvAddresses.ItemsSource, List(Of SuspiciousEmailAddress))
        ' List.Remove drops only the first reference-equal match, unlike the loops in the other
        ' success paths.
        oColl.Remove(oSuspiciousAddress)

        lvAddresses.ItemsSource = Nothing
        lvAddresses.ItemsSource = oColl

        If oColl.Count = 0 Then

            Me.Cancelled = False
            Me.Close()

        End If

    End Sub
End Class
