''' <summary>
''' Stand-in for the host program's framework (TORRANOR.Framework.Core), written for this module
''' from its callers: the base view models and the object tree's view model.
''' </summary>
Imports System.ComponentModel
Imports System.Windows.Controls
Imports Microsoft.Practices.Prism.Events
Imports TORTERIO.XMLStructure
Imports Unity

Namespace TORRANOR.Framework.Core

    Public Class ViewModelBase
        Implements INotifyPropertyChanged

        Protected m_AppSpace As ApplicationSpace
        Protected m_Container As IUnityContainer
        Protected m_ds As TORTERIODataSource
        Protected m_SelectedElement As PIDXEntry

        ''' <summary>
        ''' Takes the running application space and its container, through which the view model
        ''' opens its dialogs.
        ''' </summary>
        Public Sub New()
            m_AppSpace = ApplicationSpace.Current
            If m_AppSpace IsNot Nothing Then m_Container = m_AppSpace.InfrastructureContainer
        End Sub

        ''' <summary>
        ''' Executed commands reach OnCommandExecuted.
        ''' </summary>
        Public Sub New(eventAggregator As IEventAggregator, appSpace As ApplicationSpace, container As IUnityContainer, ds As TORTERIODataSource)
            m_AppSpace = appSpace
            m_Container = container
            m_ds = ds
            eventAggregator.GetEvent(Of Events.CommandExecutedEvent)().Subscribe(AddressOf OnCommandExecuted, True)
        End Sub

        Public ReadOnly Property AppSpace As ApplicationSpace
            Get
                Return m_AppSpace
            End Get
        End Property

        Protected Overridable Sub OnCommandExecuted(e As Events.CommandExecutedEventArgs)
        End Sub

        Protected Overridable Sub RaiseCanExecuteChanged()
        End Sub

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Sub OnPropertyChanged(name As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        End Sub

    End Class

    Public Class ObjectTreeViewModel
        Inherits ViewModelBase

        Protected m_SelectedNode As PIDXNode

        Public Sub New(ds As TORTERIODataSource, appSpace As ApplicationSpace, rootEntry As PIDXEntry, eventAggregator As IEventAggregator, container As IUnityContainer)
            MyBase.New(eventAggregator, appSpace, container, ds)
        End Sub

        ''' <summary>
        ''' The host's object tree menu is not part of this stand-in.
        ''' </summary>
        Public Overridable ReadOnly Property ContextMenu As ContextMenu
            Get
                Return Nothing
            End Get
        End Property

        Public Overridable Property SelectedNode As PIDXNode
            Get
                Return m_SelectedNode
            End Get
            Set(value As PIDXNode)
                m_SelectedNode = value
                OnPropertyChanged("SelectedNode")
            End Set
        End Property

        ''' <summary>
        ''' Selects the entry with the HID, when the data source knows it.
        ''' </summary>
        Public Sub SelectNodeInTree(hid As String)
            Dim entry As PIDXEntry = DataElements.SelectElement(m_ds, New HID(hid), String.Empty)
            If entry IsNot Nothing Then SelectedNode = New PIDXNode(entry)
        End Sub

    End Class

    Public Class ObjectEditingPanelViewModel
        Inherits ViewModelBase

        Private m_Data As Object

        Public Property Data As Object
            Get
                Return m_Data
            End Get
            Set(value As Object)
                m_Data = value
                OnPropertyChanged("Data")
            End Set
        End Property

    End Class

    Public Class DataRowViewWrapper
        Public Sub New(row As DataRowView)
            Me.Row = row
        End Sub

        Public ReadOnly Property Row As DataRowView
    End Class

End Namespace
