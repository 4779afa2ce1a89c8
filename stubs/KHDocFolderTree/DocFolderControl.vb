' Stand-in for the maker's KHDocFolderTree assembly (not available here): a tree of a case's
' document folders, built from the DataSet its host hands over through GetTreeView. Only the
' members that LorroRix calls are written.
Imports System.Data
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Namespace KHDocFolderTree

    Public Enum DocFolderMaintenanceMode
        View = 0
    End Enum

    ''' <summary>
    ''' The picked folder, as SelectedFolder returns it.
    ''' </summary>
    Public Class DocFolder
        Public Property id As Integer
        Public Property name As String
    End Class

    ''' <summary>
    ''' The DataSet's first table lists one folder a row in the columns FolderID, FolderName and
    ''' ParentID; a ParentID of 0 or DBNull marks a top-level folder. A plain click picks one
    ''' folder; Ctrl+click adds it to the multi-selection that MultiSelect lists.
    ''' </summary>
    Public Class DocFolderControl
        Inherits Grid

        Public Event GetTreeView(ByVal MaintenanceMode As DocFolderMaintenanceMode, ByVal sKey As String, ByVal iFolderID As Integer, ByRef oDS As DataSet)
        Public Event SelectedFolderChanged(ByVal FolderID As Integer, ByVal FolderName As String, ByVal FolderPath As String)
        Public Event MultiSelectChanged()

        Public Property FileSharingEnabled As Boolean
        Public Property FolderID As Integer
        Public Property KeyValue As String
        Public ReadOnly Property SelectedFolder As DocFolder

        Private WithEvents tvFolders As New TreeView
        Private ReadOnly colMultiSelect As New List(Of Integer)

        Public Sub New()
            Children.Add(tvFolders)
        End Sub

        ''' <summary>
        ''' Lists the picked folder ids as &lt;Folders&gt;&lt;Folder id="n"/&gt;...&lt;/Folders&gt;.
        ''' </summary>
        Public ReadOnly Property MultiSelect As Xml.XmlDocument
            Get
                Dim oDoc As New Xml.XmlDocument
                Dim oRoot As Xml.XmlElement = oDoc.CreateElement("Folders")
                oDoc.AppendChild(oRoot)
                For Each nID As Integer In colMultiSelect
                    Dim oFolder As Xml.XmlElement = oDoc.CreateElement("Folder")
                    oFolder.SetAttribute("id", nID.ToString)
                    oRoot.AppendChild(oFolder)
                Next
                Return oDoc
            End Get
        End Property

        Public Sub ReloadTreeview()
            Dim oDS As DataSet = Nothing
            RaiseEvent GetTreeView(DocFolderMaintenanceMode.View, KeyValue, FolderID, oDS)
            tvFolders.Items.Clear()
            If oDS Is Nothing OrElse oDS.Tables.Count = 0 Then Exit Sub

            Dim colItems As New Dictionary(Of Integer, TreeViewItem)
            Dim oTable As DataTable = oDS.Tables(0)
            For Each oRow As DataRow In oTable.Rows
                Dim oFolder As New DocFolder With {.id = CInt(oRow("FolderID")), .name = CStr(oRow("FolderName"))}
                colItems(oFolder.id) = New TreeViewItem With {.Header = oFolder.name, .Tag = oFolder, .IsExpanded = True}
            Next
            For Each oRow As DataRow In oTable.Rows
                Dim oItem As TreeViewItem = colItems(CInt(oRow("FolderID")))
                Dim nParent As Integer = If(IsDBNull(oRow("ParentID")), 0, CInt(oRow("ParentID")))
                If colItems.ContainsKey(nParent) AndAlso nParent <> CInt(oRow("FolderID")) Then
                    colItems(nParent).Items.Add(oItem)
                Else
                    tvFolders.Items.Add(oItem)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Selects the folder with this id; an id the tree does not hold clears the selection.
        ''' </summary>
        Public Sub SelectFolderId(ByVal nFolderID As Integer)
            Dim oItem As TreeViewItem = FindItem(tvFolders.Items, nFolderID)
            If oItem IsNot Nothing Then
                oItem.IsSelected = True
            Else
                _SelectedFolder = Nothing
            End If
        End Sub

        Private Function FindItem(ByVal colItems As ItemCollection, ByVal nFolderID As Integer) As TreeViewItem
            For Each oItem As TreeViewItem In colItems
                If CType(oItem.Tag, DocFolder).id = nFolderID Then Return oItem
                Dim oFound As TreeViewItem = FindItem(oItem.Items, nFolderID)
                If oFound IsNot Nothing Then Return oFound
            Next
            Return Nothing
        End Function

        Private Sub tvFolders_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles tvFolders.SelectedItemChanged
            Dim oItem As TreeViewItem = TryCast(e.NewValue, TreeViewItem)
            If oItem Is Nothing Then Exit Sub
            _SelectedFolder = CType(oItem.Tag, DocFolder)

            If (Keyboard.Modifiers And ModifierKeys.Control) = 0 Then colMultiSelect.Clear()
            If Not colMultiSelect.Contains(_SelectedFolder.id) Then colMultiSelect.Add(_SelectedFolder.id)

            ' The path runs from the top-level folder down, joined with "\".
            Dim sPath As String = _SelectedFolder.name
            Dim oParent As TreeViewItem = TryCast(oItem.Parent, TreeViewItem)
            While oParent IsNot Nothing
                sPath = CType(oParent.Tag, DocFolder).name & "\" & sPath
                oParent = TryCast(oParent.Parent, TreeViewItem)
            End While

            RaiseEvent SelectedFolderChanged(_SelectedFolder.id, _SelectedFolder.name, sPath)
            RaiseEvent MultiSelectChanged()
        End Sub
    End Class

End Namespace
