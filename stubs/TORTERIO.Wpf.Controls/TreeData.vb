''' <summary>Stand-in for the vendor's library, written for this module.</summary>
Imports System.Collections.ObjectModel

Namespace TORTERIO.Wpf.Controls.VTreeView

    ''' <summary>The roots of a virtual tree and its flattened visible list.</summary>
    Public Class TreeData

        Private ReadOnly m_Roots As New List(Of TreeNode)
        Private ReadOnly m_Items As New ObservableCollection(Of TreeNode)

        ''' <summary>Each root followed, depth first, by the children of expanded nodes.</summary>
        Public ReadOnly Property Items As ObservableCollection(Of TreeNode)
            Get
                Return m_Items
            End Get
        End Property

        Public Sub AddRootItem(node As TreeNode)
            m_Roots.Add(node)
            Relayout()
        End Sub

        Public Sub AddRootItems(nodes As TreeNode())
            m_Roots.AddRange(nodes)
            Relayout()
        End Sub

        Public Sub ClearAll()
            m_Roots.Clear()
            m_Items.Clear()
        End Sub

        ''' <summary>Lays the tree out again after the children of node (Nothing: the roots) changed.</summary>
        Public Sub UpdateChildren(node As TreeNode)
            Relayout()
        End Sub

        ''' <summary>Removes node from the roots, or from the Children of every node that holds it.</summary>
        Public Sub RemoveNode(node As TreeNode)
            If Not m_Roots.Remove(node) Then RemoveFrom(m_Roots, node)
            Relayout()
        End Sub

        Private Shared Sub RemoveFrom(nodes As IEnumerable(Of TreeNode), node As TreeNode)
            For Each parent As TreeNode In nodes
                parent.Children.Remove(node)
                RemoveFrom(parent.Children, node)
            Next
        End Sub

        Private Sub Relayout()
            Dim index As Integer = 0
            For Each root As TreeNode In m_Roots
                index = Place(root, 0, index)
            Next
            While m_Items.Count > index
                m_Items.RemoveAt(m_Items.Count - 1)
            End While
        End Sub

        ''' <summary>
        ''' Puts node at index of Items (moving it there if it is further down, so the list view keeps
        ''' its selection), then its children if it is expanded; returns the index after the last one placed.
        ''' </summary>
        Private Function Place(node As TreeNode, level As Integer, index As Integer) As Integer
            node.Level = level
            node.m_Owner = Me
            Dim current As Integer = m_Items.IndexOf(node)
            If current > index Then
                m_Items.Move(current, index)
            ElseIf current < index Then
                m_Items.Insert(index, node)
            End If
            index += 1
            If node.IsExpanded Then
                For Each child As TreeNode In node.Children
                    index = Place(child, level + 1, index)
                Next
            End If
            Return index
        End Function

    End Class

End Namespace
