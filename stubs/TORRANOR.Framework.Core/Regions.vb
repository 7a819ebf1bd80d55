''' <summary>
''' Stand-in for the host program's framework (TORRANOR.Framework.Core), written for this module
''' from its callers: the host's regions, its region manager and the bootstrapper that announces
''' each region it creates.
''' </summary>
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Practices.Prism.Regions
Imports Unity

Namespace TORRANOR.Framework.Core

    ''' <summary>
    ''' The names of the host's own regions.
    ''' </summary>
    Public Class Regions
        Public Const MainToolBar As String = "MainToolBar"
        Public Const ObjectTreeContextMenu As String = "ObjectTreeContextMenu"
    End Class

    Public Class RegionAddedEventArgs
        Inherits EventArgs

        Public Sub New(region As IRegion)
            Me.Region = region
        End Sub

        Public ReadOnly Property Region As IRegion

        Public ReadOnly Property RegionName As String
            Get
                Return Region.Name
            End Get
        End Property
    End Class

    Public Class TORRANORRegionManager
        Implements IRegionManager

        Private ReadOnly m_Regions As New List(Of IRegion)

        Public ReadOnly Property Regions As IEnumerable(Of IRegion) Implements IRegionManager.Regions
            Get
                Return m_Regions
            End Get
        End Property

        Friend Sub AddRegion(region As IRegion)
            region.RegionManager = Me
            m_Regions.Add(region)
        End Sub

        ''' <summary>
        ''' Adds a view resolved from the application's container to the region; a view that sets
        ''' no DataContext of its own gets a resolved view model.
        ''' </summary>
        Public Sub AddControlToRegionStatic(Of TView As FrameworkElement, TViewModel)(e As RegionAddedEventArgs, appSpace As ApplicationSpace)
            Dim view As TView = appSpace.InfrastructureContainer.Resolve(Of TView)()
            If view.DataContext Is Nothing Then view.DataContext = appSpace.InfrastructureContainer.Resolve(Of TViewModel)()
            e.Region.Add(view)
        End Sub

    End Class

    Public Class AppSpaceBootStrapper

        Private ReadOnly m_RegionManager As TORRANORRegionManager

        Public Event RegionAdded As EventHandler(Of RegionAddedEventArgs)

        Public Sub New(regionManager As TORRANORRegionManager)
            m_RegionManager = regionManager
        End Sub

        ''' <summary>
        ''' Makes a control of the host's window a region and announces it.
        ''' </summary>
        Public Function CreateRegion(name As String, control As FrameworkElement) As IRegion
            Dim region As New ControlRegion(name, control)
            m_RegionManager.AddRegion(region)
            RaiseEvent RegionAdded(Me, New RegionAddedEventArgs(region))
            Return region
        End Function

    End Class

    ''' <summary>
    ''' A region over a control: an ItemsControl shows every view as an item, a ContentControl
    ''' shows the view added last.
    ''' </summary>
    Public Class ControlRegion
        Implements IRegion

        Private ReadOnly m_Control As FrameworkElement
        Private ReadOnly m_Views As New ViewsCollection

        Public Sub New(name As String, control As FrameworkElement)
            Me.Name = name
            m_Control = control
        End Sub

        Public ReadOnly Property Name As String Implements IRegion.Name

        Public ReadOnly Property Views As IViewsCollection Implements IRegion.Views
            Get
                Return m_Views
            End Get
        End Property

        Public Property RegionManager As IRegionManager Implements IRegion.RegionManager

        Public Function Add(view As Object) As IRegionManager Implements IRegion.Add
            m_Views.Add(view)
            If TypeOf m_Control Is ItemsControl Then
                CType(m_Control, ItemsControl).Items.Add(view)
            Else
                CType(m_Control, ContentControl).Content = view
            End If
            Return RegionManager
        End Function

        Public Sub Remove(view As Object) Implements IRegion.Remove
            m_Views.Remove(view)
            If TypeOf m_Control Is ItemsControl Then
                CType(m_Control, ItemsControl).Items.Remove(view)
            ElseIf CType(m_Control, ContentControl).Content Is view Then
                CType(m_Control, ContentControl).Content = Nothing
            End If
        End Sub

        Private Class ViewsCollection
            Inherits List(Of Object)
            Implements IViewsCollection

            Public Shadows Function Contains(value As Object) As Boolean Implements IViewsCollection.Contains
                Return MyBase.Contains(value)
            End Function
        End Class

    End Class

End Namespace
