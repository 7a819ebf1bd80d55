''' <summary>
''' Stands in for the host program: it does the host's part of loading the cabling module and
''' nothing more. It registers what the module's constructors take, initializes the module and
''' shows one window whose regions the module fills.
''' </summary>
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.Prism.Regions
Imports TORRANOR.Framework.Core
Imports TORRANOR.Module.Verkabelung
Imports TORTERIO.PlugInLib
Imports TORTERIO.XMLStructure
Imports Unity
Imports ModuleRegions = TORRANOR.Module.Verkabelung.Regions

Module Program

    <STAThread>
    Sub Main()
        Dim app As New Application()
        Dim container As New UnityContainer()
        Dim eventAggregator As New EventAggregator()
        Dim appSpace As New ApplicationSpace(eventAggregator) With {.InfrastructureContainer = container}
        Dim ds As New TORTERIODataSource()
        Dim regionManager As New TORRANORRegionManager()
        Dim bootStrapper As New AppSpaceBootStrapper(regionManager)

        container.RegisterInstance(appSpace)
        container.RegisterInstance(ds)
        container.RegisterInstance(Of IEventAggregator)(eventAggregator)
        container.RegisterInstance(eventAggregator)
        container.RegisterInstance(Of IRegionManager)(regionManager)
        container.RegisterInstance(Of IRegionViewRegistry)(New RegionViewRegistry())
        container.RegisterInstance(bootStrapper)
        container.RegisterInstance(New PlugInManager())

        ' The host's own commands that the module calls or listens to.
        For Each name As String In {"TORRANOR_SelectInObjectTree", "TORRANOR_Object_View", "TORRANOR_Object_Edit", "TORRANOR_Object_Remove"}
            appSpace.InsertAndRegisterCommand(ds, name, name, name)
        Next

        container.Resolve(Of VerkabelungModule)().Initialize()

        app.Run(CreateWindow(bootStrapper))
    End Sub

    ''' <summary>
    ''' The window: the toolbar, the object tree with its context menu and the locations tree on
    ''' the left, a tab for each of the module's other regions. Each region is created through the
    ''' bootstrapper, so the module hears of it.
    ''' </summary>
    Private Function CreateWindow(bootStrapper As AppSpaceBootStrapper) As Window
        Dim toolBar As New ToolBar()
        DockPanel.SetDock(toolBar, Dock.Top)
        Dim contextMenu As New ContextMenu()
        Dim objectTree As New TORRANOR.Framework.Core.UI.ObjectTree() With {.ContextMenu = contextMenu, .Height = 200}
        Dim locations As New ContentControl()
        Dim left As New DockPanel() With {.Width = 250}
        DockPanel.SetDock(objectTree, Dock.Top)
        left.Children.Add(objectTree)
        left.Children.Add(locations)
        DockPanel.SetDock(left, Dock.Left)
        Dim tabs As New TabControl()
        Dim root As New DockPanel()
        root.Children.Add(toolBar)
        root.Children.Add(left)
        root.Children.Add(tabs)

        bootStrapper.CreateRegion(ModuleRegions.MainToolBar, toolBar)
        bootStrapper.CreateRegion(ModuleRegions.ObjectTreeContextMenu, contextMenu)
        bootStrapper.CreateRegion(ModuleRegions.LIEGTree, locations)
        For Each name As String In {ModuleRegions.Verkabelung_Main, ModuleRegions.CPEdit, ModuleRegions.Dependency_DEPPanel, ModuleRegions.DependencyTree, ModuleRegions.ElementAssigns}
            Dim tab As New TabItem() With {.Header = name}
            tabs.Items.Add(tab)
            bootStrapper.CreateRegion(name, tab)
        Next

        Return New Window() With {.Title = "Verkabelung", .Width = 1200, .Height = 800, .Content = root}
    End Function

End Module
