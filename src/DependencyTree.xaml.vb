' Builds a dependency tree for a selected view by taking drops of PIDXNode or LIEGTreeNode objects
' and turning each into a DependencyTreeNode. On a drop, the row under the mouse is found by
' hit-testing each generated ListViewItem. That item's node becomes the parent, and with no item
' there the new node becomes a root. The connection is stored through DBLayerCPS before the tree
' data and view model collections change. The view model exists only from Loaded onward and also
' serves as the DataContext.
Imports TORTERIO.XMLStructure
Imports TORRANOR.Framework.Core
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports TORTERIO.Wpf.Controls.VTreeView
Imports Unity
Imports Microsoft.Practices.Prism.Regions
Imports TORRANOR.Framework.Core.Domain.CPS
Imports TORRANOR.Framework.Core.ModuleLayers.CPS

Partial Public Class DependencyTree

	Private m_ds As TORTERIODataSource
	Private m_AppSpace As ApplicationSpace
	Private m_RegionManager As IRegionManager
	Private m_ViewModel As DependencyTreeViewModel
    Private m_Container As IUnityContainer

	Public Sub New(ByVal ds As TORTERIODataSource, ByVal AppSpace As ApplicationSpace, ByVal container As IUnityContainer, ByVal regionManager As IRegionManager)
		InitializeComponent()
		m_ds = ds
        m_AppSpace = AppSpace
        m_RegionManager = regionManager
        m_Container = container

    End Sub


    Private Sub DependencyTree_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' The view model is built on Loaded because it needs trvDependencies.Data. Before that,
        ' m_ViewModel is Nothing, and a drop throws inside the caught block, which reports it.
        m_ViewModel = New DependencyTreeViewModel(m_ds, Me.m_AppSpace, Me.trvDependencies.Data)
        ' Bindings in the markup resolve against this view model, including its selected view.
        Me.DataContext = m_ViewModel
    End Sub

    Private Sub trvDependencies_DragOver(ByVal sender As Object, ByVal e As System.Windows.DragEventArgs)
        ' Only unsupported data is refused. For a PIDXNode or LIEGTreeNode, the effect stays as
        ' the drag source set it.
        If Not e.Data.GetDataPresent(GetType(PIDXNode)) AndAlso Not e.Data.GetDataPresent(GetType(LIEGTreeNode)) Then e.Effects = DragDropEffects.None
    End Sub

    Private Sub trvDependencies_Drop(ByVal sender As Object, ByVal e As System.Windows.DragEventArgs)
        Try

            ' Drops made while no view is selected change nothing.
            If Not m_ViewModel.SelectedView Is Nothing Then
                ' e.GetPosition is passed as a delegate so the mouse position can be measured
                ' relative to each item tested.
                Dim index As Integer = GetCurrentIndex(AddressOf e.GetPosition, Me.trvDependencies)
                Dim parent As DependencyTreeNode = Nothing
                ' An index of -1 means no row is under the mouse, and the dropped node becomes a
                ' top-level item.
                If index > -1 Then
                    'parent element selected
                    parent = CType(GetListViewItem(index, Me.trvDependencies).Content, DependencyTreeNode)
                End If
                Dim NewNode As DependencyTreeNode = Nothing
                ' PIDXNode is checked first, so data that carries both types is handled as a PIDX
                ' entry.
                If e.Data.GetDataPresent(GetType(PIDXNode)) Then
                    Dim Entry As PIDXNode = CType(e.Data.GetData(GetType(PIDXNode)), PIDXNode)
                    ' The type tag is "PIDX_" followed by the element's type id, while LIEG nodes
                    ' get the plain tag "LIEG".
                    NewNode = New DependencyTreeNode(Entry.HID, Entry.Name, parent, m_AppSpace, m_ds, ("PIDX_" & Entry.PIDXElement.TypeId.ToString))
                ElseIf e.Data.GetDataPresent(GetType(LIEGTreeNode)) Then
                    Dim node As LIEGTreeNode = CType(e.Data.GetData(GetType(LIEGTreeNode)), LIEGTreeNode)
                    NewNode = New DependencyTreeNode(node.ID, node.Name, parent, m_AppSpace, m_ds, "LIEG")
                End If
                If Not NewNode Is Nothing Then
                    ' The connection is stored first (a root with a Nothing parent), so a failed
                    ' store adds no node to the tree.
                    DBLayerCPS.AddConnection(m_ds, m_ViewModel.SelectedViewID, parent, NewNode)
                    If parent Is Nothing Then
                        'top level Item
                        trvDependencies.Data.AddRootItem(NewNode)
                        m_ViewModel.RootNodes.Add(NewNode)
                    Else
                        parent.Children.Add(NewNode)
                        ' After the child is added to the parent's Children, the tree data must be
                        ' told to refresh that parent, or the new child stays hidden.
                        trvDependencies.Data.UpdateChildren(parent)
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any failure in the steps above is reported here, and the steps after the failing one
            ' do not run.
            TORTERIO.LogHandler.ShowError(GetType(DependencyTree), "Fehler beim Hinzufügen des Elements zur Ansicht.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Scans the items in order and returns the first one whose bounds hold the mouse. Items
    ''' without a generated container are skipped, and -1 means no hit.
    ''' </summary>
    Private Function GetCurrentIndex(ByVal getPosition As GetPositionDelegate, ByVal lst As ListView) As Integer
        For i As Integer = 0 To lst.Items.Count - 1
            Dim lstItem As ListViewItem = GetListViewItem(i, lst)
            If Not lstItem Is Nothing AndAlso IsMouseOverTarget(lstItem, getPosition) Then Return i
        Next
        Return -1
    End Function

    Private Function IsMouseOverTarget(ByVal target As Visual, ByVal getposition As GetPositionDelegate) As Boolean
        ' The descendant bounds and the mouse position are both relative to the item itself. For a
        ' 200 by 20 item, a point at (50, 10) is inside and (50, 25) is outside.
        Dim bounds As Rect = VisualTreeHelper.GetDescendantBounds(target)
        Dim mousePos As Point = getposition(CType(target, IInputElement))
        Return bounds.Contains(mousePos)
    End Function

	Private Function GetListViewItem(ByVal index As Integer, ByVal lst As ListView) As ListViewItem
		' While containers are still being generated, no item is returned, so a drop in that state
		' lands at the root.
		If (lst.ItemContainerGenerator.Status <> GeneratorStatus.ContainersGenerated) Then
			Return Nothing
        End If
		Return TryCast(lst.ItemContainerGenerator.ContainerFromIndex(index), ListViewItem)
	End Function

    ''' <summary>
    ''' Matches the signature of DragEventArgs.GetPosition, so that method can be passed with
    ''' AddressOf.
    ''' </summary>
    Public Delegate Function GetPositionDelegate(ByVal element As IInputElement) As Point


End Class
