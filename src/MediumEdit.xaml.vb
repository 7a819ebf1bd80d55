' Dialog part that edits one medium row by hosting a general object-editing panel. The caller sets
' Medium, and usually ViewModel, before the control loads. On Loaded, a panel and its view model
' are resolved from the container and pointed at the medium instances table and at the edit ID
' looked up from the row's UID. The panel is then added to the layout root. Closing and the result
' depend on the assigned view model: its Ok event raises CloseDialog, and DialogResult reads its
' result.
Imports TORRANOR.Framework.Core
Imports TORTERIO.XMLStructure
Imports Microsoft.Practices.Prism.PubSubEvents
Imports Unity
Imports Microsoft.Practices.Prism
Imports Microsoft.Practices.Prism.Regions
Imports System.ComponentModel

''' <summary>
''' A control to display and edit medium properties.
''' </summary>
Partial Public Class MediumEdit
    Implements IDialogUIPart

    Private m_ds As TORTERIO.XMLStructure.TORTERIODataSource
    Private m_AppSpace As TORRANOR.Framework.Core.ApplicationSpace
    Private m_RegionManager As Microsoft.Practices.Prism.Regions.IRegionManager
    Private m_Registry As IRegionViewRegistry
    Private m_Container As IUnityContainer
    Public Event CloseDialog As EventHandler Implements Framework.Core.IDialogUIPart.CloseDialog

    Private m_DialogResult As Boolean?
    Private m_CloseOnOK As Boolean
    Private m_Medium As Data.DataRowView
    ''' <summary>
    ''' Gets or set the medium data to be displayed and edited.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Medium() As Data.DataRowView
        Get
            Return m_Medium
        End Get
        Set(ByVal value As Data.DataRowView)
            m_Medium = value
        End Set
    End Property

    ''' <summary>
    ''' Creates a new instance.
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="AppSpace"></param>
    ''' <param name="regionmanager"></param>
    ''' <param name="registry"></param>
    ''' <param name="container"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal ds As TORTERIO.XMLStructure.TORTERIODataSource, ByVal AppSpace As TORRANOR.Framework.Core.ApplicationSpace, ByVal regionmanager As IRegionManager, ByVal registry As IRegionViewRegistry, container As IUnityContainer)
        InitializeComponent()
        m_ds = ds
        m_AppSpace = AppSpace
        m_RegionManager = regionmanager
        m_Registry = registry
        m_Container = container
    End Sub

    Public Property CloseOnOK As Boolean Implements IDialogUIPart.CloseOnOK
        Get
            Return m_CloseOnOK
        End Get
        Set(ByVal value As Boolean)
            m_CloseOnOK = value
        End Set
    End Property

    ''' <summary>
    ''' Empty, so this part never cancels the dialog's closing.
    ''' </summary>
    Public Sub DialogClosing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Implements IDialogUIPart.DialogClosing

    End Sub

    Public Property DialogResult As Boolean? Implements IDialogUIPart.DialogResult
        Get
            ' Only a view model implementing IDialogViewModel supplies the result. With any other
            ' view model, or none, the getter returns False and never Nothing.
            If TypeOf ViewModel Is IDialogViewModel Then
                Return DirectCast(ViewModel, IDialogViewModel).DialogResult
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean?)
            m_DialogResult = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the viewmodel.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ViewModel As Object Implements IDialogUIPart.ViewModel
        Get
            Return DataContext
        End Get
        Set(ByVal value As Object)
            ' ViewModel is simply the DataContext, so the getter also returns a DataContext that
            ' was set some other way.
            DataContext = value
            ' A handler is attached only for IDialogViewModel instances. A plain object becomes
            ' the DataContext but cannot close the dialog.
            If TypeOf value Is IDialogViewModel Then
                AddHandler (DirectCast(value, IDialogViewModel)).Ok, AddressOf OnOK
            End If
        End Set
    End Property

    Private Sub OnOK(sender As Object, e As EventArgs)
        ' The Ok event's arguments are passed on unchanged, with this control as the sender.
        RaiseEvent CloseDialog(Me, e)
    End Sub

    Private Sub MediumEdit_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' A new panel and view model are resolved on every load. So each Loaded event adds one
        ' more panel to LayoutRoot.
        Dim edit = m_Container.Resolve(Of Framework.Core.UI.ObjectEditingPanel)
        Dim EditVM = m_Container.Resolve(Of ObjectEditingPanelViewModel)
        edit.RegisterUICommands = False
        edit.TableName = "OD_MEDIUM_INSTANCES"
        ' Medium must be set by now: its UID column is read and cast to Guid, so a missing row or
        ' a non-Guid UID fails here.
        edit.EditID = ModuleLayers.CPS.DBLayerCPS.SelectMediumEditID(m_ds, CType(Medium("UID"), Guid))
        ' The panel edits the caller's DataRowView itself, so its changes appear in the same row
        ' the caller passed in.
        EditVM.Data = Medium
        edit.DataContext = EditVM
        LayoutRoot.Children.Add(edit)
    End Sub

End Class
