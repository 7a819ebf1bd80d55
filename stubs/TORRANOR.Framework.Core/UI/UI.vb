''' <summary>
''' Stand-in for the host program's framework (TORRANOR.Framework.Core), written for this module
''' from its callers: the object tree and the object editing panel. The host's object data and
''' editing forms are not part of this stand-in.
''' </summary>
Imports System.Windows.Controls
Imports Microsoft.Practices.Prism.Regions
Imports TORTERIO.Wpf.Controls.VTreeView
Imports TORTERIO.XMLStructure

Namespace TORRANOR.Framework.Core.UI

    Public Class ObjectTree
        Inherits VTreeView

        Private m_ViewModel As ObjectTreeViewModel

        Public Property ViewModel As ObjectTreeViewModel
            Get
                Return m_ViewModel
            End Get
            Set(value As ObjectTreeViewModel)
                m_ViewModel = value
                DataContext = value
                ContextMenu = value.ContextMenu
            End Set
        End Property

    End Class

    Public Class ObjectEditingPanel
        Inherits UserControl

        Public Sub New(ds As TORTERIODataSource, appSpace As ApplicationSpace, regionManager As IRegionManager, registry As IRegionViewRegistry)
        End Sub

        Public Property RegisterUICommands As Boolean
        Public Property Entry As PIDXEntry
        Public Property TableName As String
        Public Property EditID As Guid

    End Class

End Namespace
