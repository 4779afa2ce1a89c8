' A settings dialog that also shows the add-in's version and target framework. The caller
' constructs it with the version string and its own labels for cases, clients and associates, sets
' the public properties, and then shows it. The Loaded handler copies those properties into the
' controls, and OK copies the controls back. Cancel, or closing the window any other way, leaves
' Cancelled True so the caller can ignore the values. The uninstall button also closes the dialog,
' with Uninstall set, once it finds the uninstaller batch file.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading

Class AboutThisAddin
    ''' <summary>
    ''' Tick count taken when the dialog is constructed; the Closed handler subtracts it to measure
    ''' how long the dialog stayed open.
    ''' </summary>
    Private mnDialogLoaded As long = Now.Ticks
    ''' <summary>
    ''' Set by the OK, Cancel and uninstall paths just before Close, so Closing can tell these
    ''' closes from one made through the window frame.
    ''' </summary>
    Private bButtonCloseClick As Boolean
    ''' <summary>
    ''' Starts True in the constructor and is cleared only by OK and by a confirmed uninstall.
    ''' </summary>
    Property Cancelled As Boolean
    Property RestoreQuestionPrompt As Boolean
    Property AutoSaveSent As Boolean
    Property AutoSaveToCase As Boolean
    Property AutoSaveWithAttToCase As Boolean
    Property AutoSaveWithOptions As Boolean
    Property AutoSaveUnassignedSent As Boolean
    Property StripEmailChain As Boolean
    Property ApplyEmailDateToAllAttachments As Boolean
    Property GroupEmailToAction As Boolean
    Property IgnoreImages As Boolean
    Property IgnoreImagesAtt As Boolean
    ''' <summary>
    ''' Minimum image sizes in pixels; Loaded shows them as text and OK parses them back.
    ''' </summary>
    Property IIMinWidth As Integer
    Property IIMinHeight As Integer
    Property IgnoreEmbeddedImagesOnly As Boolean
    Property IgnoreLocalAddresses As Boolean
    Property IgnoreAllAddresses As Boolean
    Property UseDraftMaintenance As Boolean
    Property DeferSave As Boolean
    Property WarnPotentiallyMissing As Boolean
    Property ConvertToPDF As Boolean
    Property IncludeTrackChanges As Boolean
    Property Uninstall As Boolean
    Property SaveCaseCode As Boolean
    Property SaveClientName As Boolean
    Property SaveCaseDescription As Boolean
    Property ApplySaveCaseChanges As Boolean
    Property SetSubjectLine As Boolean
    Property AppendToExistingSubjectLine As Boolean
    Property SubjectPrefix As String
    Property SubjectLine As String
    Property AutoNavigateCaseDiary As Boolean
    Property UncompleteActionsWithFollowon As Boolean
    ''' <summary>
    ''' Caller-supplied wording put in place of "Case", "Client" and "Associate" in control text.
    ''' </summary>
    Private Property CaseLabel As String
    Private Property ClientLabel As String
    Private Property AssociateLabel As String

    ''' <summary>
    ''' Acts on the three case-information checkboxes at once instead of storing a value, so it only
    ''' works after InitializeComponent has created them. Loaded never changes IsEnabled, so the
    ''' setting holds once the dialog is shown.
    ''' </summary>
    Public WriteOnly Property AllowOverride As Boolean
        Set(value As Boolean)

            If value = True Then
                cbCaseCode.IsEnabled = True
                cbClientname.IsEnabled = True
                cbCaseDescription.IsEnabled = True
            Else
                cbCaseCode.IsEnabled = False
                cbClientname.IsEnabled = False
                cbCaseDescription.IsEnabled = False
            End If
        End Set
    End Property


    Public Sub New(ByVal sVersion As String, ByVal sCaseLabel As String, ByVal sClientLabel As String, ByVal sAssociateLabel As String)
        CaseLabel = sCaseLabel
        ClientLabel = sClientLabel
        AssociateLabel = sAssociateLabel
        InitializeComponent()

        ' Scans the assembly's own attributes for a TargetFrameworkAttribute; if several match,
        ' the last one wins, and if none do the text block keeps its XAML value.
        Dim attributes() As Object = System.Reflection.Assembly.GetExecutingAssembly().GetCustomAttributes(False)
        For Each attribute As Object In attributes
            Dim tfA As System.Runtime.Versioning.TargetFrameworkAttribute = Nothing
            Try
                tfA = TryCast(attribute, System.Runtime.Versioning.TargetFrameworkAttribute)
            Catch
            End Try
            If tfA IsNot Nothing Then tbDotNetVersion.Text = tfA.FrameworkDisplayName
        Next

        ' String.Replace is case-sensitive, so only "Case" with a capital C changes; with a label
        ' of "Matter", "Save Case code" becomes "Save Matter code".
        tbCaseInformationOptions.Text = tbCaseInformationOptions.Text.Replace("Case", CaseLabel)
        cbCaseCode.Content = cbCaseCode.Content.ToString.Replace("Case", CaseLabel)
        cbClientname.Content = cbClientname.Content.ToString.Replace("Client", ClientLabel)
        cbCaseDescription.Content = cbCaseDescription.Content.ToString.Replace("Case", CaseLabel)

        cbStripEmailChain.ToolTip = cbStripEmailChain.ToolTip.ToString.Replace("Case", CaseLabel)
        cbIgnoreLocalAddresses.ToolTip = cbIgnoreLocalAddresses.ToolTip.ToString.Replace("Case", CaseLabel)
        cbConvertToPDF.ToolTip = cbConvertToPDF.ToolTip.ToString.Replace("Case", CaseLabel)
        cbIgnoreAllAddresses.ToolTip = cbIgnoreAllAddresses.ToolTip.ToString.Replace("Case", CaseLabel)

        cbNavigateToDiary.Content = cbNavigateToDiary.Content.ToString.Replace("Case", CaseLabel)
        ' This tooltip also has lowercase occurrences, which get the lowercased label.
        cbNavigateToDiary.ToolTip = cbNavigateToDiary.ToolTip.ToString.Replace("Case", CaseLabel).Replace("case", CaseLabel.ToLower)
        ' This tooltip is a TextBlock rather than a string, so its Text is edited in place; if it
        ' were anything else, TryCast would give Nothing and this line would throw.
        TryCast(cbWarnPotentiallyMissing.ToolTip, TextBlock).Text = TryCast(cbWarnPotentiallyMissing.ToolTip, TextBlock).Text.Replace("Case", CaseLabel)

        ' Runs after the "Case" replacement on the same two tooltips, which are now plain strings,
        ' so both labels end up substituted.
        cbIgnoreLocalAddresses.ToolTip = cbIgnoreLocalAddresses.ToolTip.ToString.Replace("Associate", sAssociateLabel)
        cbIgnoreAllAddresses.ToolTip = cbIgnoreAllAddresses.ToolTip.ToString.Replace("Associate", sAssociateLabel)

        lblVersionContent.Text = sVersion

        ' Defaulting to cancelled means any close that isn't an OK reports nothing to apply.
        Cancelled = True
        RestoreQuestionPrompt = False

    End Sub

    ''' <summary>
    ''' Copies every control back into its property and marks the dialog as accepted.
    ''' </summary>
    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click

        Dim regKey As Microsoft.Win32.RegistryKey
        Cancelled = False
        ' IsChecked is a nullable Boolean; comparing with True treats an indeterminate (Nothing)
        ' box as unchecked.
        If cbRestoreQuestionPrompt.IsChecked = True Then
            RestoreQuestionPrompt = True

            ' Resets the stored "do not show again" answers so those prompts appear again, then
            ' logs the action.
            regKey = Globals.GetKHOUTLRegistryKey

            regKey.SetValue("RecipientLinkWarning_DoNotShowAgain", "no", Microsoft.Win32.RegistryValueKind.String)
            regKey.SetValue("SendWithOptionsCancelReadAndUnderstood", "False")
            regKey.SetValue("SendWithOptionsDeselectReadAndUnderstood", "False")
            Globals.DoAskToLog(TypeName(Window.GetWindow(Me)), "Reinstated Question Prompts", Nothing)
        Else
            RestoreQuestionPrompt = False
        End If

        If cbAutoSaveSent.IsChecked = True Then
            AutoSaveSent = True
        Else
            AutoSaveSent = False
        End If
        If cbStripEmailChain.IsChecked = True Then
            StripEmailChain = True
        Else
            StripEmailChain = False
        End If
        If cbUseEmailDateForAttachments.IsChecked = True Then
            ApplyEmailDateToAllAttachments = True
        Else
            ApplyEmailDateToAllAttachments = False
        End If
        If cbGroupEmailsToAction.IsChecked = True Then
            GroupEmailToAction = True
        Else
            GroupEmailToAction = False
        End If
        ' Ignoring all addresses implies ignoring local ones, matching Loaded and the Checked
        ' handler.
        If cbIgnoreAllAddresses.IsChecked = True Then
            IgnoreLocalAddresses = True
            IgnoreAllAddresses = True
        Else
            IgnoreAllAddresses = False
            If cbIgnoreLocalAddresses.IsChecked = True Then
                IgnoreLocalAddresses = True
            Else
                IgnoreLocalAddresses = False
            End If
        End If
        If cbUseDraftMaintenance.IsChecked = True Then
            UseDraftMaintenance = True
        Else
            UseDraftMaintenance = False
        End If
        If cbDeferSave.IsChecked = True Then
            DeferSave = True
        Else
            DeferSave = False
        End If
        If cbUncompleteActionsWithFollowon.IsChecked = True Then
            UncompleteActionsWithFollowon = True
        Else
            UncompleteActionsWithFollowon = False
        End If
        If cbWarnPotentiallyMissing.IsChecked = True Then
            WarnPotentiallyMissing = True
        Else
            WarnPotentiallyMissing = False
        End If
        If cbNavigateToDiary.IsChecked = True Then
            AutoNavigateCaseDiary = True
        Else
            AutoNavigateCaseDiary = False
        End If
        If cbConvertToPDF.IsChecked = True Then
            ConvertToPDF = True
        Else
            ConvertToPDF = False
        End If
        If cbIncludeTrackChanges.IsChecked = True Then
            IncludeTrackChanges = True
        Else
            IncludeTrackChanges = False
        End If

        If cbSaveUnassigned.IsChecked = True Then
            AutoSaveUnassignedSent = True
        Else
            AutoSaveUnassignedSent = False
        End If

        If cbIgnoreImages.IsChecked = True Then
            IgnoreImages = True
        Else
            IgnoreImages = False
        End If
        ' The test is inverted here: Nothing = False yields Nothing, which the If treats as false,
        ' so an indeterminate box sets IgnoreImagesAtt to True.
        If cbIgnoreImagesAtt.IsChecked = False Then
            IgnoreImagesAtt = False
        Else
            IgnoreImagesAtt = True
        End If
        If cbIgnoreEmbedded.IsChecked = True Then
            IgnoreEmbeddedImagesOnly = True
        Else
            IgnoreEmbeddedImagesOnly = False
        End If

        If cbCaseCode.IsChecked = True Then
            SaveCaseCode = True
        Else
            SaveCaseCode = False
        End If
        If cbClientname.IsChecked = True Then
            SaveClientName = True
        Else
            SaveClientName = False
        End If
        If cbCaseDescription.IsChecked = True Then
            SaveCaseDescription = True
        Else
            SaveCaseDescription = False
        End If
        If cbApplyCaseInformationChanges.IsChecked = True Then
            ApplySaveCaseChanges = True
        Else
            ApplySaveCaseChanges = False
        End If

        ' Val reads the leading number, so "12px" gives 12 and "abc" gives 0; rounding is away
        ' from zero, so 2.5 becomes 3. A value too large for Integer throws on assignment, and the
        ' width stays 0.
        IIMinWidth = 0
        Try
            IIMinWidth = Math.Round(Val(txtMinPixelsWidth.Text), 0, MidpointRounding.AwayFromZero)
        Catch ex As Exception

        End Try
        IIMinHeight = 0
        Try
            IIMinHeight = Math.Round(Val(txtMinPixelsHeight.Text), 0, MidpointRounding.AwayFromZero)
        Catch ex As Exception

        End Try

        ' These are copied straight from the nullable IsChecked values, without the "= True" test
        ' used above.
        AutoSaveWithOptions = radSaveWithOptions.IsChecked
        AutoSaveToCase = radSaveToCase.IsChecked
        AutoSaveWithAttToCase = radSaveAttToCase.IsChecked
        SetSubjectLine = cbSetSubjectLine.IsChecked
        AppendToExistingSubjectLine = cbAppendSubjectLine.IsChecked
        SubjectPrefix = tbPrefix.Text
        SubjectLine = tbSubject.Text
        ' Sets the flag before Close so Closing doesn't put Cancelled back to True.
        bButtonCloseClick = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' Discards all edits; the properties keep the values the caller set.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Cancelled = True
        RestoreQuestionPrompt = False
        bButtonCloseClick = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' Logs when the dialog stayed open more than two minutes, counted from construction rather
    ''' than Loaded; 3.5 minutes would log "Dialog ignored for 3.5 minutes".
    ''' </summary>
    Private Sub AboutThisAddin_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        Dim nlDateTime As Long = Now.Ticks
        Dim nlElapsed As New System.TimeSpan(nlDateTime - Me.mnDialogLoaded)
        If nlElapsed.TotalMinutes > 2 Then
            Globals.DoAskToLog(TypeName(Me), "Dialog ignored for " & nlElapsed.TotalMinutes.ToString & " minutes", Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Reached by every close; only closes not started by a button are forced to count as
    ''' cancelled.
    ''' </summary>
    Private Sub AboutThisAddin_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        If bButtonCloseClick = False Then
            Cancelled = True
            RestoreQuestionPrompt = False
        End If
    End Sub

    ''' <summary>
    ''' Copies the properties into the controls, so the caller must set them after construction and
    ''' before the window loads.
    ''' </summary>
    Private Sub AboutThisAddin_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        ' Checking cbIgnoreAllAddresses raises its Checked event, which also locks the
        ' local-address box; Loaded forces IgnoreLocalAddresses True in this case as well.
        If IgnoreAllAddresses Then
            IgnoreLocalAddresses = True
            cbIgnoreLocalAddresses.IsChecked = True
            cbIgnoreAllAddresses.IsChecked = True
        Else
            cbIgnoreAllAddresses.IsChecked = False
            cbIgnoreLocalAddresses.IsChecked = IgnoreLocalAddresses
        End If

        If UseDraftMaintenance Then
            cbUseDraftMaintenance.IsChecked = True
        Else
            cbUseDraftMaintenance.IsChecked = False
        End If
        If DeferSave Then
            cbDeferSave.IsChecked = True
        Else
            cbDeferSave.IsChecked = False
        End If
        If UncompleteActionsWithFollowon Then
            cbUncompleteActionsWithFollowon.IsChecked = True
        Else
            cbUncompleteActionsWithFollowon.IsChecked = False
        End If
        If WarnPotentiallyMissing Then
            cbWarnPotentiallyMissing.IsChecked = True
        Else
            cbWarnPotentiallyMissing.IsChecked = False
        End If
        cbConvertToPDF.IsChecked = ConvertToPDF
        cbIncludeTrackChanges.IsChecked = IncludeTrackChanges
        cbStripEmailChain.IsChecked = StripEmailChain
        cbUseEmailDateForAttachments.IsChecked = ApplyEmailDateToAllAttachments
        cbGroupEmailsToAction.IsChecked = GroupEmailToAction
        cbAutoSaveSent.IsChecked = AutoSaveSent
        cbNavigateToDiary.IsChecked = AutoNavigateCaseDiary
        ' Only one save mode is selected: AutoSaveToCase takes priority over
        ' AutoSaveWithAttToCase, and when neither is set the "with options" radio is chosen.
        If AutoSaveToCase Then
            radSaveWithOptions.IsChecked = False
            radSaveAttToCase.IsChecked = False

            radSaveToCase.IsChecked = True
        ElseIf AutoSaveWithAttToCase Then
            radSaveWithOptions.IsChecked = False
            radSaveToCase.IsChecked = False

            radSaveAttToCase.IsChecked = True
        Else
            radSaveToCase.IsChecked = False
            radSaveAttToCase.IsChecked = False

            radSaveWithOptions.IsChecked = True
        End If
        cbSaveUnassigned.IsChecked = AutoSaveUnassignedSent
        cbIgnoreImages.IsChecked = IgnoreImages
        cbIgnoreImagesAtt.IsChecked = IgnoreImagesAtt
        cbIgnoreEmbedded.IsChecked = IgnoreEmbeddedImagesOnly
        txtMinPixelsWidth.Text = IIMinWidth.ToString
        txtMinPixelsHeight.Text = IIMinHeight.ToString

        cbCaseCode.IsChecked = SaveCaseCode
        cbClientname.IsChecked = SaveClientName
        cbCaseDescription.IsChecked = SaveCaseDescription

        ' Starts unchecked every time, whatever ApplySaveCaseChanges held before.
        cbApplyCaseInformationChanges.IsChecked = False

        cbSetSubjectLine.IsChecked = SetSubjectLine
        cbAppendSubjectLine.IsChecked = AppendToExistingSubjectLine
        tbPrefix.Text = SubjectPrefix
        tbSubject.Text = SubjectLine
    End Sub

    ''' <summary>
    ''' vbDefaultButton2 makes "No" the default, so pressing Enter does not start the uninstall.
    ''' </summary>
    Private Sub btnUninstall_Click(sender As Object, e As RoutedEventArgs) Handles btnUninstall.Click
        If MsgBox("PLEASE NOTE: Outlook must be closed for this process to proceed." & vbCrLf &
                  "If you choose ""Yes"", Outlook will be closed forcibly and you" & vbCrLf &
                  "will lose any work that you have not saved." & vbCrLf &
                  vbCrLf & "Are you sure you want to uninstall this product right now?", vbYesNo + vbDefaultButton2, "Uninstalling Evlavel Outlook Integration") = vbYes Then
            Dim sUninstallerFolder As String = ""
            Try
                ' Takes the folder of the running assembly from its CodeBase URI; for example,
                ' C:\Addin\Addin.dll gives C:\Addin.
                Dim oCodeBase As New Uri(Reflection.Assembly.GetExecutingAssembly.CodeBase)
                sUninstallerFolder = oCodeBase.LocalPath
                Dim n As Integer = sUninstallerFolder.LastIndexOf("\")
                If n >= 0 Then
                    sUninstallerFolder = sUninstallerFolder.Substring(0, n)
                End If
            Catch ex As Exception

            End Try

            ' Falls back to the process's current directory, and then to the 32-bit system folder,
            ' when the assembly path gives nothing.
            If sUninstallerFolder = "" Then
                Try
                    sUninstallerFolder = System.IO.Directory.GetCurrentDirectory
                Catch ex As Exception

                End Try
            End If
            If sUninstallerFolder = "" Then
                Try
                    sUninstallerFolder = Environment.GetFolderPath(Environment.SpecialFolder.SystemX86)
                Catch ex As Exception
                    sUninstallerFolder = ""
                End Try
            End If
            ' If the batch file is absent from the chosen folder, the user is told and the dialog
            ' stays open.
            If Not (KHNetworkSecurity.NetworkSecurity.FileExists(sUninstallerFolder & "\UninstallUAC.bat")) Then
                MsgBox("Could not find the Uninstaller. Uninstall cannot proceed. You can still uninstall this product through your Control Panel.", vbExclamation, "Cannot uninstall")
                Exit Sub
            End If
            ' This method only checks that the batch file exists; it closes the dialog with
            ' Uninstall True and Cancelled False, and the caller acts on that.
            If sUninstallerFolder <> "" Then
                Try
                    Cancelled = False
                    Uninstall = True
                    bButtonCloseClick = True
                    Me.Close()
                Catch ex As Exception
                    GoTo MissingUninstaller
                End Try
            Else
' Reached either from the Else branch or by the GoTo in the Catch above.
MissingUninstaller:
                MsgBox("Could not find the Uninstaller. Uninstall cannot proceed. You can still uninstall this product through your Control Panel.", vbExclamation, "Cannot uninstall")

            End If
        End If
    End Sub

    ''' <summary>
    ''' While "ignore all" is checked, the local-address box is kept checked and cannot be changed.
    ''' </summary>
    Private Sub cbIgnoreAllAddresses_Checked(sender As Object, e As RoutedEventArgs) Handles cbIgnoreAllAddresses.Checked
        cbIgnoreLocalAddresses.IsChecked = True
        cbIgnoreLocalAddresses.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Re-enables the local-address box but leaves it checked, so the user must clear it
    ''' themselves.
    ''' </summary>
    Private Sub cbIgnoreAllAddresses_Unchecked(sender As Object, e As RoutedEventArgs) Handles cbIgnoreAllAddresses.Unchecked
        cbIgnoreLocalAddresses.IsEnabled = True
    End Sub

End Class
