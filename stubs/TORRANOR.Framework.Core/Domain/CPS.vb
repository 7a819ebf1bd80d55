''' <summary>
''' Stand-in for the host program's framework (TORRANOR.Framework.Core), written for this module
''' from its callers: the nodes of the cabling and dependency trees.
''' </summary>
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports TORTERIO.Wpf.Controls.VTreeView
Imports TORTERIO.XMLStructure

Namespace TORRANOR.Framework.Core.Domain.CPS

    Public Enum ElementType
        Element = 0
        [Interface] = 1
        ConnectionPoint = 2
        Medium = 3
        Connection = 4
    End Enum

    ''' <summary>
    ''' A device, interface, connection point or medium in a cabling tree. Parent is a stack: a
    ''' node hidden by the detail level pushes its own parent onto its children's stacks.
    ''' </summary>
    Public Class ElementNode
        Inherits TreeNode

        ''' <summary>
        ''' Interface images by interface name.
        ''' </summary>
        Public Shared IFImages As New Dictionary(Of String, BitmapImage)

        Public Sub New(id As String, name As String, elementType As ElementType, parent As ElementNode, typeUID As Guid, appSpace As ApplicationSpace, ds As TORTERIODataSource)
            Me.ID = id
            Me.Name = name
            Me.ElementType = elementType
            Me.TypeUID = typeUID
            Me.Parent.Push(parent)
        End Sub

        Public ReadOnly Property ID As String
        Public ReadOnly Property ElementType As ElementType
        Public ReadOnly Property TypeUID As Guid
        Public ReadOnly Property Parent As New Stack(Of ElementNode)

        Public Overrides ReadOnly Property Image As ImageSource
            Get
                If ElementType = ElementType.Interface AndAlso IFImages.ContainsKey(Name) Then Return IFImages(Name)
                Return Nothing
            End Get
        End Property

        Public Sub AddChild(child As ElementNode)
            Children.Add(child)
        End Sub

        Public Sub RemoveChild(child As ElementNode)
            Children.Remove(child)
        End Sub

        Public Sub ClearChildren()
            Children.Clear()
        End Sub

    End Class

    ''' <summary>
    ''' A node of a stored dependency view; NodeType says what it stands for ("PIDX_" plus a type
    ''' ID, "LIEG" or "GROUP_" plus a field name).
    ''' </summary>
    Public Class DependencyTreeNode
        Inherits TreeNode

        Public Sub New(id As String, name As String, parent As DependencyTreeNode, appSpace As ApplicationSpace, ds As TORTERIODataSource, nodeType As String)
            Me.ID = id
            Me.Name = name
            Me.Parent = parent
            Me.NodeType = nodeType
        End Sub

        Public ReadOnly Property ID As String
        Public ReadOnly Property Parent As DependencyTreeNode
        Public ReadOnly Property NodeType As String

    End Class

End Namespace
