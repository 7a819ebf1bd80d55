' Specializes the object tree for use inside the element assignment dialog. It shows no context
' menu and overrides SelectedNode so that setting it only stores the node and raises the change
' notification, with no call to the base setter.
Imports TORRANOR.Framework.Core
Imports TORTERIO.XMLStructure
Imports Microsoft.Practices.Prism.Events
Imports Unity
Imports System.Windows.Controls
Imports TORTERIO.Wpf.Controls.VTreeView
Imports ISH.ObjectLibrary
Imports TORTERIO.PlugInLib
Imports TORRANOR.Framework.Core.Domain
Imports TORRANOR.Framework.Core.Domain.CPS
Imports TORRANOR.Framework.Core.PIDXData
Imports TORRANOR.Framework.Core.ModuleLayers.CPS
Imports TORRANOR.Framework.Core.Plugins

Public Class TORRANORElementAssignTreeViewModel
    Inherits ObjectTreeViewModel

    Public Sub New(ByVal eventaggregator As IEventAggregator, ByVal appSpace As ApplicationSpace, ByVal container As IUnityContainer, ByVal ds As TORTERIODataSource)
        MyBase.New(ds, appSpace, Nothing, eventaggregator, container)
    End Sub

    Public Overrides ReadOnly Property ContextMenu As ContextMenu
        Get
            ' Kontextmenu ist nicht erwünscht!
            Return Nothing
        End Get
    End Property

    Public Overrides Property SelectedNode As PIDXNode
        Get
            Return m_SelectedNode
        End Get
        Set(ByVal value As PIDXNode)
            m_SelectedNode = value
            OnPropertyChanged("SelectedNode")
        End Set
    End Property
End Class
