''' <summary>
''' Stand-in for the host program's framework (TORRANOR.Framework.Core), written for this module
''' from its callers: object types, their groups and fields, and their tree nodes.
''' </summary>
Imports TORTERIO.Wpf.Controls.VTreeView

Namespace TORRANOR.Framework.Core

    Public Class ObjectType
        Public Property TypeId As Guid
        Public Property Name As String
        Public Property GroupId As Guid?
        Public ReadOnly Property Fields As New Dictionary(Of String, ObjectTypeFieldDefinition)

        Public ReadOnly Property HasFields As Boolean
            Get
                Return Fields.Count > 0
            End Get
        End Property
    End Class

    Public Class ObjectTypeFieldDefinition
        Public Property Name As String
        Public Property DisplayName As String
    End Class

    Public Class ObjectTypeGroup
        Public Sub New(id As Guid, name As String, description As String, image As String, parent As ObjectTypeGroup)
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property Types As New Dictionary(Of Guid, ObjectType)
        Public ReadOnly Property ChildGroups As New Dictionary(Of Guid, ObjectTypeGroup)
    End Class

    ''' <summary>
    ''' A group in a tree: its child groups, then its types.
    ''' </summary>
    Public Class ObjectTypeGroupNode
        Inherits TreeNode

        Public Sub New(group As ObjectTypeGroup, expanded As Boolean, parent As ObjectTypeGroupNode)
            Name = group.Name
            IsExpanded = expanded
            For Each childGroup As ObjectTypeGroup In group.ChildGroups.Values
                Children.Add(New ObjectTypeGroupNode(childGroup, expanded, Me))
            Next
            For Each type As ObjectType In group.Types.Values
                Children.Add(New ObjectTypeNode(type))
            Next
        End Sub
    End Class

    Public Class ObjectTypeNode
        Inherits TreeNode

        Public Sub New(type As ObjectType)
            Me.Type = type
            Name = type.Name
        End Sub

        Public ReadOnly Property Type As ObjectType
    End Class

End Namespace
