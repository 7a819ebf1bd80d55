' Builds a two-level tree: one root node per row of SelectLiegList and, under each root, one child
' per row of that root's SelectObjektList. Both queries receive the plugin's security provider
' instance. Loading runs from the constructor and clears the tree first, so calling LoadTreeData
' again rebuilds the tree instead of appending to it.
Imports System.ComponentModel
Imports TORTERIO.Wpf.Controls.VTreeView
Imports TORTERIO.PlugInLib
Imports TORTERIO.XMLStructure
Imports TORRANOR.Framework.Core

Public Class LIEGTreeViewModel
    Implements INotifyPropertyChanged

#Region "Variables"
    Private m_TreeData As TreeData
    Private m_ds As TORTERIODataSource
    Private m_AppSpace As ApplicationSpace

#End Region

#Region "Constructor"

    Public Sub New(ByVal ds As TORTERIODataSource, ByVal AppSpace As ApplicationSpace, ByVal treeData As TreeData)
        m_ds = ds
        m_AppSpace = AppSpace
        m_TreeData = treeData
        LoadTreeData()
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' The setter neither raises PropertyChanged nor reloads, so LoadTreeData must be called after
    ''' swapping the tree.
    ''' </summary>
    Public Property TreeData() As TreeData
        Get
            Return m_TreeData
        End Get
        Set(ByVal value As TreeData)
            m_TreeData = value
        End Set
    End Property

    ''' <summary>
    ''' Does nothing while TreeData is Nothing. Each root receives all of its children before it is
    ''' added to the tree, and child nodes get the root as their parent.
    ''' </summary>
    Public Sub LoadTreeData()

        If TreeData IsNot Nothing Then

            TreeData.ClearAll()

            Dim tbl As DataTable = TORTERIO.BLL.FMLiegenschaftsLayer.SelectLiegList(m_ds, True, TORTERIOPlugIn.DRARALIOSecurityProvider.ProviderInstance)

            For Each row As DataRow In tbl.Rows
                Dim root As New LIEGTreeNode(row("LIEGID"), row("NAME"), Nothing, m_AppSpace, m_ds)
                ' The object list is filtered by the current root's LIEGID, so every root costs
                ' one extra query.
                Dim objlist As DataTable = TORTERIO.BLL.FMObjektLayer.SelectObjektList(m_ds, True, row("LIEGID"), TORTERIOPlugIn.DRARALIOSecurityProvider.ProviderInstance)

                For Each childRow As DataRow In objlist.Rows
                    Dim child As New LIEGTreeNode(childRow("RKV_ID"), childRow("OBJ_NAME"), root, m_AppSpace, m_ds)
                    root.Children.Add(child)
                Next

                TreeData.AddRootItem(root)
            Next

        End If

    End Sub

#End Region

#Region "INotifyPropertyChanged Members"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private Sub OnPropertyChangedInternal(ByVal PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub


#End Region

End Class
