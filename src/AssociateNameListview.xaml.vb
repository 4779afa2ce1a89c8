' Wraps a ListView of AssociateName rows and highlights search matches inside them. Whenever the
' item container generator changes status, each generated row's visual tree is searched for grids
' whose name starts with "gsb". Each such grid holds a value text, a search text and a grid that
' is rebuilt as a row of plain and yellow pieces. The inner SelectionChanged is passed on to users
' of the control.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Markup

Public Class AssociateNameListview

    Private WithEvents lvItemContainerGenerator As Controls.ItemContainerGenerator


    Public Event SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)

    ''' <summary>
    ''' The getter returns Nothing if a source of another type was set through MyListView.
    ''' </summary>
    Public Property ItemsSource() As List(Of AssociateName)
        Get
            Return TryCast(lvItems.ItemsSource, List(Of AssociateName))
        End Get
        Set(value As List(Of AssociateName))
            lvItems.ItemsSource = value
        End Set
    End Property

    Public ReadOnly Property MyListView As ListView
        Get
            Return lvItems
        End Get
    End Property

    Public ReadOnly Property MyView As GridView
        Get
            Return gItemsView
        End Get
    End Property


    Private Sub DoProcessSearchBlocks()
        Dim lngTotalRows As Integer
        Dim lngCtr As Integer
        Dim oLI As ListViewItem

        lngCtr = 0
        If lvItems Is Nothing Then
            Return
        End If
        If lvItems.Items Is Nothing Then
            Return
        End If
        lngTotalRows = lvItems.Items.Count
        ' Rows not yet generated, such as virtualized ones off screen, give Nothing from
        ' ContainerFromIndex and are skipped until a later status change.
        For lngCtr = 0 To lngTotalRows - 1
            oLI = DirectCast(lvItems.ItemContainerGenerator.ContainerFromIndex(lngCtr), Windows.Controls.ListViewItem)
            If Not oLI Is Nothing Then
                ProcessSearchBlocks(oLI)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Depth-first walk of the visual tree that stops at a matching gsb grid, so that grid's own
    ''' children are not searched.
    ''' </summary>
    Private Sub ProcessSearchBlocks(ByVal oD As DependencyObject)
        Const sGSB As String = "gsb"
        Dim nCount As Integer

        If oD Is Nothing Then Return

        Dim oG As Grid

        oG = TryCast(oD, Grid)
        If Not oG Is Nothing Then

            ' Does this grid contain the search block elements?
            If oG.Name.IndexOf(sGSB) = 0 Then

                If Not oG.Children Is Nothing Then
                    ' The expected order is the highlight grid at 0, the value TextBlock at 1 and
                    ' the search TextBlock at 2. Any other layout falls through to the plain child
                    ' walk below.
                    If oG.Children.Count >= 3 Then
                        Dim oValue As TextBlock = TryCast(oG.Children.Item(1), TextBlock)
                        Dim oSearch As TextBlock = TryCast(oG.Children.Item(2), TextBlock)
                        Dim oBlocks As Grid = TryCast(oG.Children.Item(0), Grid)
                        If (Not oSearch Is Nothing) And (Not oValue Is Nothing) And (Not oBlocks Is Nothing) Then
                            SetSearchBlocks(oValue, oSearch, oBlocks)
                            Return
                        End If
                    End If
                End If

            End If
        End If

        nCount = VisualTreeHelper.GetChildrenCount(oD)
        For ctr As Integer = 0 To nCount - 1
            ProcessSearchBlocks(VisualTreeHelper.GetChild(oD, ctr))
        Next ctr

    End Sub

    ''' <summary>
    ''' The target grid is cleared first so repeated status changes do not stack highlights. With no
    ''' search text, it stays empty.
    ''' </summary>
    Private Sub SetSearchBlocks(ByVal oValue As TextBlock, ByVal oSearch As TextBlock, ByVal oG As Grid)

        If oG Is Nothing Then Return

        'remove highlighter elements
        While oG.Children.Count > 0
            oG.Children.RemoveAt(0)
        End While
        If oValue Is Nothing Then Return
        If oSearch Is Nothing Then Return
        ' An empty search would match at index 0 forever in the loop below.
        If oSearch.Text = "" Then Return

        Dim sValue As String = oValue.Text
        Dim sSearch As String = oSearch.Text
        Dim oFnt As System.Drawing.Font = New System.Drawing.Font(oValue.FontFamily.ToString, 9)
        Dim nIdx As Integer
        Dim oSp As StackPanel = New StackPanel()
        oSp.Orientation = Orientation.Horizontal
        oSp.HorizontalAlignment = Windows.HorizontalAlignment.Left

        oG.Children.Add(oSp)
        'find all instances of the searchtext 

        nIdx = sValue.IndexOf(sSearch, 0, StringComparison.CurrentCultureIgnoreCase)

        ' Example: value "Smith Smithers" with search "smith". The match at 0 adds an empty piece
        ' and "Smith". The remainder " Smithers" matches at 1, adding " " and "Smith". Then "ers"
        ' has no match. Case is ignored under the current culture.
        While nIdx > -1
            Dim oBlock As Controls.Grid
            Dim oTB As TextBlock
            'start with leading text, if any
            oBlock = New Controls.Grid
            oBlock.Visibility = Windows.Visibility.Visible
            oBlock.Background = Brushes.Transparent
            oBlock.Margin = New Thickness(0)
            oSp.Children.Add(oBlock)
            oTB = New TextBlock
            oTB.Text = sValue.Substring(0, nIdx)
            oBlock.Children.Add(oTB)
            'now the highlighted text
            oBlock = New Controls.Grid
            oBlock.Visibility = Windows.Visibility.Visible
            oBlock.Background = Brushes.Yellow
            oBlock.Margin = New Thickness(0)
            oSp.Children.Add(oBlock)
            oTB = New TextBlock
            oTB.Text = sValue.Substring(nIdx, sSearch.Length)
            oBlock.Children.Add(oTB)
            'update for next one
            sValue = sValue.Substring(nIdx + sSearch.Length)
            nIdx = sValue.IndexOf(sSearch, 0, StringComparison.CurrentCultureIgnoreCase)
        End While

        oFnt.Dispose()
        oFnt = Nothing
    End Sub

    Private Sub lvItemContainerGenerator_StatusChanged(sender As Object, e As EventArgs) Handles lvItemContainerGenerator.StatusChanged
        DoProcessSearchBlocks()

    End Sub

    ''' <summary>
    ''' The generator is read after InitializeComponent, once lvItems exists. Storing it in the
    ''' WithEvents field hooks StatusChanged.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        lvItemContainerGenerator = lvItems.ItemContainerGenerator

    End Sub

    ''' <summary>
    ''' The sender passed on is lvItems, not this control.
    ''' </summary>
    Private Sub lvItems_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lvItems.SelectionChanged
        RaiseEvent SelectionChanged(sender, e)

    End Sub

End Class

''' <summary>
''' Row type bound to the AlreadyAssigned window's matter list.
''' </summary>
Public Class AssignedMatter
    Public Property MatterCode As String
    Public Property ClientCode As String
    Public Property MatterDescription As String
    Public Property ClientName As String
    Public Property ActionID As Integer
    Public Property Subject As String
End Class
