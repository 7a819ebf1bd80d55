' Code-behind for the logical locations tree view. The constructor only stores the data source,
' application space, region manager and container. The view model is built when the control loads,
' from the stored data source and application space plus the tree's Data, and it becomes the
' DataContext. On load the tree is also registered with DragDropHandler for its selected item,
' with a copy effect and LIEGTreeNode as the type.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports TORTERIO.Wpf.Controls.VTreeView
Imports TORRANOR.Framework.Core

''' <summary>
''' A view to display the logical locations tree.
''' </summary>
''' <remarks></remarks>
Partial Public Class LIEGTree

    Private m_ds As TORTERIO.XMLStructure.TORTERIODataSource
    Private m_AppSpace As Framework.Core.ApplicationSpace
    Private m_RegionManager As Microsoft.Practices.Prism.Regions.IRegionManager
    Private m_ViewModel As LIEGTreeViewModel
    Private m_Container As Unity.IUnityContainer

    Public Sub New(ByVal ds As TORTERIO.XMLStructure.TORTERIODataSource, ByVal AppSpace As TORRANOR.Framework.Core.ApplicationSpace, container As Unity.IUnityContainer, ByVal regionManager As Microsoft.Practices.Prism.Regions.IRegionManager)
        InitializeComponent()
        m_ds = ds
        m_AppSpace = AppSpace
        m_RegionManager = regionManager
        m_Container = container
    End Sub

    Private Sub LIEGTree_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Loaded can fire more than once, for example when the control is taken out of the visual
        ' tree and put back. Each time, a new view model replaces the DataContext and the
        ' drag-drop registration runs again.
        m_ViewModel = New LIEGTreeViewModel(m_ds, m_AppSpace, trvLIEG.Data)
        DataContext = m_ViewModel

        DragDropHandler.Register(trvLIEG, Selector.SelectedItemProperty, False, DragDropEffects.Copy, GetType(LIEGTreeNode))
    End Sub

End Class
