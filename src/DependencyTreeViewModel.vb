' Holds the state behind an editor for stored dependency views: the list of views, the selected
' one, and the tree of nodes that belongs to a view. Setting SelectedViewID clears the shared
' TreeData and rebuilds it depth-first from the data layer. For that reason, creating a plain or
' grouped view reloads the list and then sets that ID to show it. Removing a node unlinks it and
' its subtree from the in-memory tree and deletes their stored connections for the current view.
' Saving writes the current root node IDs, joined by semicolons, into the selected view's row and
' hands the row to the data layer.
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.Domain.CPS
Imports TORTERIO.Wpf.Controls.VTreeView
Imports System.Data
Imports TORTERIO.XMLStructure
Imports TORTERIO.BLL
Imports TORRANOR.Framework.Core.ModuleLayers.CPS
Imports Microsoft.Practices.Prism.Commands
Imports TORRANOR.[Module].Verkabelung

Public Class DependencyTreeViewModel
    Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Shared with the tree control. LoadTreeData clears it and adds roots, and removal updates it.
    ''' While it is Nothing, changing SelectedViewID loads nothing.
    ''' </summary>
    Private m_TreeData As TreeData

    Private m_ds As TORTERIODataSource
    Private m_AppSpace As ApplicationSpace

    Private m_Views As DataView
    Private m_SelectedView As DataRowView
    ''' <summary>
    ''' Key of the view whose tree is shown, used by loading and by connection deletes. SelectedView
    ''' is set separately and only governs saving.
    ''' </summary>
    Private m_SelectedViewID As Guid
    Private m_SelectedNode As DependencyTreeNode
    ''' <summary>
    ''' Mirror of the roots added to m_TreeData, kept so RootNodeIDs can be built from them.
    ''' </summary>
    Private m_RootNodes As List(Of DependencyTreeNode) = New List(Of DependencyTreeNode)

    Private m_CommandSaveView As DelegateCommand(Of Object)
    Private m_CommandNewView As DelegateCommand(Of Object)
    Private m_CommandRemoveNode As DelegateCommand(Of Object)
    Private m_CommandNewGroupedView As DelegateCommand(Of Object)


    Public Property Views As DataView
        Get
            Return m_Views
        End Get
        Set(ByVal value As DataView)
            m_Views = value
            OnPropertyChangedInternal("Views")
        End Set
    End Property

    Public Property SelectedView As DataRowView
        Get
            Return m_SelectedView
        End Get
        Set(ByVal value As DataRowView)
            m_SelectedView = value
            m_CommandSaveView.RaiseCanExecuteChanged()
            OnPropertyChangedInternal("SelectedView")
        End Set
    End Property

    Public Property SelectedViewID As Guid
        Get
            Return m_SelectedViewID
        End Get
        Set(ByVal value As Guid)
            m_SelectedViewID = value
            ' The tree is rebuilt before listeners are notified. Setting the same ID again still
            ' reloads.
            LoadTreeData()
            OnPropertyChangedInternal("SelectedViewID")
        End Set
    End Property

    Public Property SelectedNode As DependencyTreeNode
        Get
            Return m_SelectedNode
        End Get
        Set(ByVal value As DependencyTreeNode)
            m_SelectedNode = value
            m_CommandRemoveNode.RaiseCanExecuteChanged()
            OnPropertyChangedInternal("SelectedNode")
        End Set
    End Property

    Public Property RootNodes As List(Of DependencyTreeNode)
        Get
            Return m_RootNodes
        End Get
        Set(ByVal value As List(Of DependencyTreeNode))
            m_RootNodes = value
            OnPropertyChangedInternal("RootNodes")
        End Set
    End Property

    Public ReadOnly Property RootNodeIDs As String
        Get
            ' Roots with IDs "A" and "B" give "A;B;" and then "A;B". No roots give an empty
            ' string.
            Dim s As String = ""
            For Each n As DependencyTreeNode In m_RootNodes
                s = s + n.ID + ";"
            Next

            Return s.TrimEnd(";"c)
        End Get
    End Property

    Public ReadOnly Property CommandSaveView As DelegateCommand(Of Object)
        Get
            Return m_CommandSaveView
        End Get
    End Property

    Public ReadOnly Property CommandNewView As DelegateCommand(Of Object)
        Get
            Return m_CommandNewView
        End Get
    End Property

    Public ReadOnly Property CommandRemoveNode As DelegateCommand(Of Object)
        Get
            Return m_CommandRemoveNode
        End Get
    End Property

    Public ReadOnly Property CommandNewGroupedView As DelegateCommand(Of Object)
        Get
            Return m_CommandNewGroupedView
        End Get
    End Property

    Public Sub New(ByVal ds As TORTERIODataSource, ByVal AppSpace As ApplicationSpace, treeData As TreeData)
        m_ds = ds
        m_AppSpace = AppSpace
        m_TreeData = treeData

        ' LoadViews can run before the commands exist because the Views setter calls no command,
        ' unlike the SelectedView and SelectedNode setters.
        LoadViews()
        m_CommandSaveView = New DelegateCommand(Of Object)(AddressOf OnSaveView, AddressOf OnCanSaveView)
        m_CommandNewView = New DelegateCommand(Of Object)(AddressOf OnNewView, AddressOf OnCanNewView)
        m_CommandRemoveNode = New DelegateCommand(Of Object)(AddressOf OnRemoveNode, AddressOf OnCanRemoveNode)
        m_CommandNewGroupedView = New DelegateCommand(Of Object)(AddressOf OnNewGroupedView, AddressOf OnCanNewGroupedView)
    End Sub

    Public Property TreeData As TreeData
        Get
            Return m_TreeData
        End Get
        Set(ByVal value As TreeData)
            ' Raises no change notification and does not reload the tree.
            m_TreeData = value
        End Set
    End Property

    Private Sub LoadTreeData()
        If m_TreeData IsNot Nothing Then
            m_TreeData.ClearAll()
            ' Both are cleared together so m_RootNodes keeps matching the roots in the tree data.
            m_RootNodes.Clear()
            LoadTreeDataRecursive(m_SelectedViewID, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Called with Nothing for the top level, whose nodes become roots. Each node's children are
    ''' loaded before the node itself is attached to its parent or to the tree data.
    ''' </summary>
    Private Sub LoadTreeDataRecursive(ByVal ViewID As Guid, Parent As DependencyTreeNode)
        Dim DT As DataTable = DBLayerCPS.SelectElements(m_ds, ViewID, Parent)
        For Each drv As DataRow In DT.Rows
            Dim TreeNode As DependencyTreeNode = Nothing
            If drv("NodeType").ToString = "LIEG" Then
                ' Element IDs of length 6 are loaded through the Liegenschaft layer and those of
                ' length 10 through the object layer. Any other length builds no node.
                If drv("ElementID").ToString.Length = 6 Then
                    TreeNode = New DependencyTreeNode(drv("ElementID"), FMLiegenschaftsLayer.GetLiegDaten(m_ds, drv("ElementID").ToString, False, False), Parent, m_AppSpace, m_ds, drv("NodeType"))
                ElseIf drv("ElementID").ToString.Length = 10 Then
                    TreeNode = New DependencyTreeNode(drv("ElementID"), FMObjektLayer.GetObjektDaten(m_ds, drv("ElementID"), False), Parent, m_AppSpace, m_ds, drv("NodeType"))
                End If
            ElseIf drv("NodeType").ToString Like "PIDX*" Then
                Dim element As TORRANOR.Framework.Core.PIDXEntry = TORRANOR.Framework.Core.DataElements.SelectElement(m_ds, New TORRANOR.Framework.Core.HID(drv("ElementID")), "")
                TreeNode = New DependencyTreeNode(drv("ElementID"), element.Name, Parent, m_AppSpace, m_ds, drv("NodeType"))
            ElseIf drv("NodeType").ToString Like "GROUP*" Then
                ' Group nodes take their name straight from the row's ElementName column.
                TreeNode = New DependencyTreeNode(drv("ElementID"), drv("ElementName"), Parent, m_AppSpace, m_ds, drv("NodeType"))
            End If

            ' Rows of an unrecognised type, or of an unhandled ID length, are skipped together
            ' with anything beneath them.
            If TreeNode IsNot Nothing Then
                LoadTreeDataRecursive(ViewID, TreeNode)
                If Parent Is Nothing Then
                    m_TreeData.AddRootItem(TreeNode)
                    m_RootNodes.Add(TreeNode)
                Else
                    Parent.Children.Add(TreeNode)
                End If
            End If
        Next
    End Sub

    Private Sub LoadViews()
        Views = DBLayerCPS.SelectViews(m_ds).DefaultView
    End Sub

    Private Sub OnNewView(param As Object)
        Dim result As String = InputBox("Geben Sie bitte den Namen für die neue Ansicht ein.", "Neue Ansicht...", "Neue Ansicht")
        ' InputBox returns an empty string on cancel, so cancelling or entering nothing creates no
        ' view.
        If result <> String.Empty Then
            Dim NewViewID As Guid = DBLayerCPS.InsertView(m_ds, result)
            LoadViews()
            ' Set after LoadViews so the new view is already in the list when its tree is loaded.
            SelectedViewID = NewViewID
        End If
    End Sub

    Private Function OnCanNewView(param As Object) As Boolean
        Return True
    End Function

    Private Sub OnNewGroupedView(param As Object)
        Dim s As NewGroupedView = New NewGroupedView(m_ds, m_AppSpace)
        s.ShowDialog()
        ' For a Guid, Nothing means Guid.Empty, so the list reloads and switches only when the
        ' dialog left a non-empty ViewID.
        If s.ViewID <> Nothing Then
            LoadViews()
            SelectedViewID = s.ViewID
        End If
    End Sub

    Private Function OnCanNewGroupedView(param As Object) As Boolean
        Return True
    End Function

    Private Sub OnSaveView(param As Object)
        ' Only root node IDs go into the row. Nodes below the roots are not part of this value.
        m_SelectedView("RootElementID") = RootNodeIDs
        DBLayerCPS.UpdateView(m_ds, m_SelectedView.Row)
    End Sub

    Private Function OnCanSaveView(param As Object) As Boolean
        Return SelectedView IsNot Nothing
    End Function

    Private Sub OnRemoveNode(param As Object)
        ' A removed root must also leave m_RootNodes, or the next save would write its ID back
        ' into RootElementID.
        If m_RootNodes.Contains(m_SelectedNode) Then
            m_RootNodes.Remove(m_SelectedNode)
        End If
        RemoveNodesRecursive(m_SelectedNode)
        ' Refreshes the control's display of the children under the removed node's parent.
        m_TreeData.UpdateChildren(m_SelectedNode.Parent)
    End Sub

    Private Function OnCanRemoveNode(param As Object) As Boolean
        Return SelectedNode IsNot Nothing
    End Function

    Private Sub RemoveNodesRecursive(ByVal Node As DependencyTreeNode)
        ' Each node is unlinked from its parent, a root from the tree data, and its connection is
        ' deleted for the current view. The whole subtree follows.
        If Node.Parent Is Nothing Then
            m_TreeData.RemoveNode(Node)
        Else
            Node.Parent.Children.Remove(Node)
        End If
        ' Node.Parent is Nothing for a root, and that is passed on as is.
        DBLayerCPS.DeleteConnection(m_ds, m_SelectedViewID, Node.Parent, Node)
        ' A copy, since the recursion unlinks each child from this node's Children.
        For Each n As TreeNode In Node.Children.ToList()
            RemoveNodesRecursive(n)
        Next
    End Sub

    ' INotifyPropertyChanged
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Always reports Me as the sender.
    ''' </summary>
    Private Sub OnPropertyChangedInternal(ByVal PropertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(PropertyName))
    End Sub
End Class
