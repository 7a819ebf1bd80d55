' Shows the interfaces of the current data context in a list and, for the selected interface,
' fills a tab control with connection points, one object editing panel per tab. A view model
' resolved from the Unity container supplies both lists, and its Parent is taken from a
' DataRowViewWrapper context. Selecting an interface replaces the tab items. Panels are built at
' once when the tab containers can be generated, and otherwise in the Loaded handler. The data
' source, application space, region manager and registry from the constructor are handed on to
' each editing panel.
Imports TORRANOR.Framework.Core
Imports Microsoft.Practices.Prism.Regions
Imports Unity
Imports TORTERIO.XMLStructure
Imports System.Windows.Controls

Partial Public Class CPEdit

    Private m_ViewModel As CPEditViewModel
    Private m_Container As IUnityContainer
    Private m_AppSpace As ApplicationSpace
    Private m_RegionManager As IRegionManager
    Private m_Registry As IRegionViewRegistry
    Private m_ds As TORTERIODataSource

    Public Sub New(ByVal container As IUnityContainer, ByVal ds As TORTERIODataSource, ByVal registry As IRegionViewRegistry, ByVal regionmanager As IRegionManager, ByVal appSpace As ApplicationSpace)
        InitializeComponent()
        m_ds = ds
        m_Container = container
        m_AppSpace = appSpace
        m_RegionManager = regionmanager
        m_Registry = registry
    End Sub

    Private Sub CPEdit_DataContextChanged(ByVal sender As System.Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        ' The view model is resolved again on every data context change, and everything below
        ' works on this latest instance.
        m_ViewModel = m_Container.Resolve(Of CPEditViewModel)()
        ' For any other kind of context, Parent keeps whatever value the resolved model already
        ' holds.
        If TypeOf Me.DataContext Is DataRowViewWrapper Then
            m_ViewModel.Parent = CType(Me.DataContext, DataRowViewWrapper).Row
        End If
        Me.lstInterfaces.ItemsSource = m_ViewModel.Interfaces

        ' Selecting the first interface raises the selection change that fills the tabs for it.
        Me.lstInterfaces.SelectedIndex = 0
    End Sub

    Private Sub CPEdit_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Builds the panels for tabs that already exist at load time, which is the case the
        ' selection handler skips while containers cannot be generated.
        If Me.tabCP.Items.Count > 0 Then
            ' Every tab item is cast to PIDXEntry, so the connection point list must hold only
            ' entries.
            For Each item As PIDXEntry In Me.tabCP.Items
                CreateOEP(item)
            Next
        End If
    End Sub

    Private Sub CreateOEP(ByVal Item As PIDXEntry)
        ' ContainerFromItem gives Nothing while no container exists, so callers must run this only
        ' after the tabs are generated.
        Dim myTab As TabItem = DirectCast(Me.tabCP.ItemContainerGenerator.ContainerFromItem(Item), TabItem)
        Dim oep As New TORRANOR.Framework.Core.UI.ObjectEditingPanel(m_ds, m_AppSpace, m_RegionManager, m_Registry)
        Dim DockPanel As New DockPanel()
        DockPanel.Children.Add(oep)
        DockPanel.LastChildFill = True
        DockPanel.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
        DockPanel.VerticalAlignment = Windows.VerticalAlignment.Stretch
        myTab.Content = DockPanel
        ' NaN width and height mean automatic size, so the panel stretches with the last-child
        ' fill of the dock panel.
        oep.Width = Double.NaN
        oep.Height = Double.NaN
        oep.RegisterUICommands = False
        oep.Entry = Item

    End Sub

    Private Sub lstInterfaces_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        m_ViewModel.SelectedInterface = CType(Me.lstInterfaces.SelectedItem, System.Data.DataRowView)
        ' Read after SelectedInterface is set, so the view model already has the new interface
        ' when the list is taken.
        Me.tabCP.ItemsSource = m_ViewModel.Connectionpoints
        ' CreateOEP needs a generated TabItem for each entry. The layout pass generates the tabs
        ' for the new list at once; before the control is loaded it cannot, no panels are built
        ' here and CPEdit_Loaded builds them instead.
        Me.tabCP.UpdateLayout()
        If Me.tabCP.ItemContainerGenerator.Status = Windows.Controls.Primitives.GeneratorStatus.ContainersGenerated Then
            If Me.tabCP.Items.Count > 0 Then
                For Each item As PIDXEntry In Me.tabCP.Items
                    CreateOEP(item)
                Next
                ' Shows the first connection point once its panel is built.
                Me.tabCP.SelectedIndex = 0
            End If
        End If
    End Sub
End Class
