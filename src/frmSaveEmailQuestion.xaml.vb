' Asks how an email should be saved to a case and returns the answers as an AssignToCaseQuestion
' in oQ. The constructor stores the case label and records the start time, and Loaded presets the
' checkboxes. OK builds a fresh oQ from the checkboxes, while the Boolean ShowDialog clears oQ on
' cancel or error. On close, a dialog left open over two minutes is logged.
Imports System.Windows

Public Class frmSaveEmailQuestion
    ''' <summary>
    ''' Tick count taken in the constructor, so the Closed check measures from construction rather
    ''' than from Loaded.
    ''' </summary>
    Dim mnDialogLoaded As Long
    Public oQ As AssignToCaseQuestion

	Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOk.Click
		oQ = New AssignToCaseQuestion With {
			.AssignAsCompleteAction = chkActionCompleted.IsChecked,
            .SaveAsSingleAction = chkSingleAction.IsChecked,
            .StripEmailChain = chkStripEmailChain.IsChecked,
            .ApplyEmailDateToAllAttachments = chkUseEmailDateForAtts.IsChecked,
            .SetActionsGenerated = chkSetActionsGenerated.IsChecked,
            .ShouldDeleteEmail = chkDelEmail.IsChecked,
            .RetainAnswers = chkRetain.IsChecked,
            .DoNotAskAgain = chkDontAsk.IsChecked
        }
        ' Setting DialogResult closes the window and makes the base ShowDialog return True.
        DialogResult = True
    End Sub


    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        DialogResult = False
    End Sub

    Public Overloads Function ShowDialog() As Boolean
		Try
			Dim nResult As Boolean? = MyBase.ShowDialog()
			' A Nothing result, from closing the window without OK or Cancel, tests as False, so
			' it takes the cancel path.
			If nResult Then
				Return True
			Else
				oQ = Nothing
				Return False
			End If
		Catch oEx As Exception
			oQ = Nothing
			Return False
		End Try
	End Function

    Private Sub frmSaveEmailQuestion_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        Dim nTicksNow As Long = DateTime.Now.Ticks
        Dim oSpan As New TimeSpan(nTicksNow - mnDialogLoaded)
        ' For example, a dialog open for 150 seconds gives 2.5 minutes and is logged.
        If oSpan.TotalMinutes > 2 Then
            DoAskToLog(TypeName(Me), "Dialog ignored for " & oSpan.TotalMinutes.ToString & " minutes", Nothing)
        End If
    End Sub

    Private Sub SaveEmailQuestion_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' A caller may assign oQ after construction and before showing to preset the answers.
        If Not oQ Is Nothing Then
            chkActionCompleted.IsChecked = oQ.AssignAsCompleteAction
            chkSingleAction.IsChecked = oQ.SaveAsSingleAction
            chkStripEmailChain.IsChecked = oQ.StripEmailChain
            chkUseEmailDateForAtts.IsChecked = oQ.ApplyEmailDateToAllAttachments
            chkSetActionsGenerated.IsChecked = oQ.SetActionsGenerated
            chkDelEmail.IsChecked = oQ.ShouldDeleteEmail
        Else
            chkActionCompleted.IsChecked = True
            chkSingleAction.IsChecked = True
            chkStripEmailChain.IsChecked = False
            chkUseEmailDateForAtts.IsChecked = False
            chkSetActionsGenerated.IsChecked = True
            chkDelEmail.IsChecked = False
        End If
        ' These two always start unchecked, even when oQ supplies the others.
        chkDontAsk.IsChecked = False
        chkRetain.IsChecked = False

    End Sub

    Public Sub New(sCaseLabel As String)
		oQ = Nothing
		mnDialogLoaded = DateTime.Now.Ticks
        LabelHelper.GlobalCaseLabel = sCaseLabel
        ' This call is required by the designer.
        InitializeComponent()

		' Add any initialization after the InitializeComponent() call.

	End Sub
End Class
