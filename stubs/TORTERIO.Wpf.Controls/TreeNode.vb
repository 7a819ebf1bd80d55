''' <summary>Stand-in for the vendor's library, written for this module.</summary>
Imports System.ComponentModel
Imports System.Windows.Media

Namespace TORTERIO.Wpf.Controls.VTreeView

    ''' <summary>A node of the virtual tree. Level and the owning TreeData are set when a TreeData lays it out.</summary>
    Public Class TreeNode
        Implements INotifyPropertyChanged

        Private m_Name As String
        Private ReadOnly m_Children As New List(Of TreeNode)
        Private m_IsExpanded As Boolean
        Private m_Level As Integer
        Private m_Visibility As System.Windows.Visibility = System.Windows.Visibility.Visible
        Friend m_Owner As TreeData

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Public Overridable Property Name As String
            Get
                Return m_Name
            End Get
            Set(value As String)
                m_Name = value
            End Set
        End Property

        Public Overridable ReadOnly Property Image As ImageSource
            Get
                Return Nothing
            End Get
        End Property

        Public Overridable ReadOnly Property ImageVisibility As System.Windows.Visibility
            Get
                Return If(Image Is Nothing, System.Windows.Visibility.Collapsed, System.Windows.Visibility.Visible)
            End Get
        End Property

        Public Overridable ReadOnly Property Children As ICollection(Of TreeNode)
            Get
                Return m_Children
            End Get
        End Property

        Public ReadOnly Property HasChildren As Boolean
            Get
                Return Children.Count > 0
            End Get
        End Property

        ''' <summary>Changing it makes the TreeData showing this node lay itself out again.</summary>
        Public Property IsExpanded As Boolean
            Get
                Return m_IsExpanded
            End Get
            Set(value As Boolean)
                If value = m_IsExpanded Then Return
                m_IsExpanded = value
                OnPropertyChanged("IsExpanded")
                If m_Owner IsNot Nothing AndAlso m_Owner.Items.Contains(Me) Then m_Owner.UpdateChildren(Me)
            End Set
        End Property

        ''' <summary>Depth in the tree, set by the TreeData; roots have level 0.</summary>
        Public Property Level As Integer
            Get
                Return m_Level
            End Get
            Set(value As Integer)
                If value = m_Level Then Return
                m_Level = value
                OnPropertyChanged("Level")
            End Set
        End Property

        Public Property Visibility As System.Windows.Visibility
            Get
                Return m_Visibility
            End Get
            Set(value As System.Windows.Visibility)
                m_Visibility = value
                OnPropertyChanged("Visibility")
            End Set
        End Property

        Protected Sub OnPropertyChanged(name As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        End Sub

    End Class

End Namespace
