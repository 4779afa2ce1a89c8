' Dialog that lets the user pick an associate type for a case associate suggestion. On load the
' list shows oTypes and preselects the entry whose TypeCode matches oSug.Type, so callers must set
' both fields before the window loads. OK, or a double-click after a 200 ms timer delay, writes
' the chosen TypeCode into oSug and closes the window; Cancel closes without changing it. On
' close, the time since construction is checked and a log is offered when it exceeds two minutes.
Imports System.Windows
Imports System.Windows.Interop
Imports Microsoft.Win32
Imports System.Collections.Generic
Imports System.Windows.Input
Imports System.Windows.Controls
Imports System.ComponentModel


Public Class ChangeAssociateType
    ''' <summary>
    ''' Set when the instance is constructed, not when it is loaded, so the interval measured in
    ''' Closed includes any time before the window appears.
    ''' </summary>
    Dim mnDialogLoaded As Long = Date.Now.Ticks
    Public oSug As CaseAssociateSuggestion = Nothing
    Public oTypes As List(Of AssociateType)


    Private WithEvents oProc As Forms.Timer

    ''' <summary>
    ''' The setter discards its value, so the getter always derives the width: for a 600-wide window
    ''' it returns 555, and 255 when no hosting window is found.
    ''' </summary>
    Public Property ColWidth As Integer
        Get
            ' this property used in an xml data template binding.
            ' it is intended to hold the width of the associate columns
            ' if no one sets that value, this property will have to provide it from the dialog width - 45
            Dim oWin As Window = Nothing
            Try
                oWin = Window.GetWindow(Me)
            Catch
            End Try
            If oWin Is Nothing Then Return 255
            Return oWin.Width - 45
        End Get
        Set(ByVal value As Integer)

        End Set
    End Property


    Private Sub ChangeAssociateType_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        Dim nNowTicks As Long = Date.Now.Ticks
        Dim oInterval As TimeSpan = New TimeSpan(nNowTicks - mnDialogLoaded)
        ' For example, a dialog left open for 3.5 minutes is logged, while one closed after 90
        ' seconds is not.
        If oInterval.TotalMinutes > 2 Then
            DoAskToLog(TypeName(Me), "Dialog ignored for " & oInterval.TotalMinutes.ToString & " minutes", Nothing)
        End If
    End Sub

    Private Sub ChangeAssociateType_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        lvAssociateTypes.ItemsSource = oTypes
        For I = 0 To oTypes.Count - 1
            Dim oType As AssociateType = oTypes.Item(I)
            ' Both codes are trimmed and lowercased, so " abc" matches "ABC"; the first match
            ' wins, and no match leaves nothing selected.
            If oType.TypeCode.Trim.ToLower = oSug.Type.Trim.ToLower Then
                lvAssociateTypes.SelectedIndex = I
                Exit For
            End If
        Next

    End Sub

    ''' <summary>
    ''' Acts only when exactly one AssociateType is selected and a suggestion exists; otherwise the
    ''' dialog stays open unchanged.
    ''' </summary>
    Private Sub ProcessSelectedItem()
        If lvAssociateTypes Is Nothing Then Exit Sub
        If lvAssociateTypes.SelectedItems Is Nothing Then Exit Sub
        If lvAssociateTypes.SelectedItems.Count <> 1 Then Exit Sub
        Dim oType As AssociateType = TryCast(lvAssociateTypes.SelectedItems(0), AssociateType)
        If oType Is Nothing Then Exit Sub
        If oSug Is Nothing Then Exit Sub

        oSug.Type = oType.TypeCode
        Window.GetWindow(Me).Close()

    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        ProcessSelectedItem()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Window.GetWindow(Me).Close()
    End Sub

    Private Sub lvAssociateTypes_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles lvAssociateTypes.MouseDoubleClick
        ' Any pending timer is discarded so repeated double-clicks leave a single tick that
        ' processes the selection.
        If oProc IsNot Nothing Then
            oProc.Stop()
            oProc.Enabled = False
            oProc = Nothing
        End If
        oProc = New Forms.Timer
        oProc.Interval = 200
        oProc.Enabled = True
        oProc.Start()
    End Sub

    Private Sub oProc_Tick(sender As Object, e As EventArgs) Handles oProc.Tick
        ' The timer is stopped before processing so the tick runs only once.
        If oProc IsNot Nothing Then
            oProc.Stop()
            oProc.Enabled = False
            oProc = Nothing
        End If
        ProcessSelectedItem()

    End Sub

    Public Sub New(ByVal sAssociateLabel As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Title = Me.Title.Replace("Associate", sAssociateLabel)
    End Sub
End Class
