' Lists the interface instances of an element row and, for the selected interface, the elements
' connected through it. Both DBLayerCPS queries are keyed by the element's HID column. A data
' context change stores the row in m_Element and fills the interface list. The selection handler
' relies on m_Element from that earlier step. Each connected row becomes an ElementNode shown in
' lvChildren.
Imports Microsoft.Practices.Prism.Regions
Imports Unity
Imports TORTERIO.XMLStructure
Imports TORRANOR.Framework.Core
Imports System.Windows.Controls.Primitives
Imports TORRANOR.Framework.Core.Domain.CPS
Imports TORRANOR.Framework.Core.ModuleLayers.CPS

Partial Public Class DependencyPanel
    Private m_Container As IUnityContainer
    Private m_AppSpace As ApplicationSpace
    Private m_RegionManager As IRegionManager
    Private m_Registry As IRegionViewRegistry
    Private m_ds As TORTERIODataSource
    Private m_Element As DataRowView


    Public Sub New(ByVal container As IUnityContainer, ByVal ds As TORTERIODataSource, ByVal registry As IRegionViewRegistry, ByVal regionmanager As IRegionManager, ByVal appSpace As ApplicationSpace)
        InitializeComponent()
        m_ds = ds
        m_Container = container
        m_AppSpace = appSpace
        m_RegionManager = regionmanager
        m_Registry = registry
    End Sub

    Private Sub DependencyPanel_DataContextChanged(ByVal sender As System.Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        ' DirectCast accepts only a DataRowView or Nothing. With Nothing, the lists keep their
        ' previous contents.
        m_Element = DirectCast(Me.DataContext, System.Data.DataRowView)
        If Not m_Element Is Nothing Then
            Me.lstInterfaces.ItemsSource = DBLayerCPS.SelectInterfaceInstances(m_ds, CStr(m_Element.Item("HID"))).DefaultView
            Me.lstInterfaces.SelectedIndex = 0
        End If

    End Sub

    Private Sub lstInterfaces_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        ' A cleared selection, such as while ItemsSource is replaced, leaves the child list as it
        ' is.
        If Me.lstInterfaces.SelectedItem Is Nothing Then Return

        ' All connected elements are fetched in one query, and the selected interface is filtered
        ' in memory below.
        Dim Table As DataTable = DBLayerCPS.SelectConnectedElements(m_ds, CStr(m_Element.Item("HID")), True)
        Dim lst As New List(Of ElementNode)

        ' Single quotes in the interface name are doubled for the Select expression, so a name A'B
        ' becomes IFName='A''B'.
        For Each item As DataRow In Table.Select("IFName='" & Convert.ToString(DirectCast(Me.lstInterfaces.SelectedItem, System.Data.DataRowView).Item("Name")).Replace("'", "''") & "'")
            ' Looks up the full element for each connection row so a computed display name can be
            ' used.
            Dim singleElement As DataRow = DataElements.SelectFullElement(m_ds, DataElements.SelectElement(m_ds, New HID(CStr(item.Item("HID"))), ""))
            ' The NAME_EXPR column is used when the full element has it. Otherwise the Name of the
            ' connection row is used.
            If singleElement.Table.Columns.Contains("NAME_EXPR") Then
                lst.Add(New ElementNode(CStr(item.Item("HID")), CStr(singleElement.Item("NAME_EXPR")), ElementType.Element, Nothing, CType(item.Item("TYPE_UID"), Guid), m_AppSpace, m_ds))
            Else
                lst.Add(New ElementNode(CStr(item.Item("HID")), CStr(item.Item("Name")), ElementType.Element, Nothing, CType(item.Item("TYPE_UID"), Guid), m_AppSpace, m_ds))
            End If
        Next
        ' A new list replaces the source each time. With no matching rows, the child list is
        ' empty.
        Me.lvChildren.ItemsSource = lst

    End Sub

End Class
