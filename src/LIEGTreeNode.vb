''' <summary>
''' Tree node for the VTreeView control that holds the ID, name, parent, application space and data
''' source passed to its constructor. Image always returns Nothing, so ImageVisibility always yields
''' Collapsed and ImageSize always yields 0 by 0. ImageSize would otherwise cast the image to
''' BitmapImage, keep a bitmap up to 16 high at its own size (12 by 10 stays 12 by 10), reduce a
''' taller one to 16 by 16, and give 0 by 0 for zero height. Children starts as an empty list, and
''' the constructor does not add the node to its parent, so callers must add it themselves. IFImages
''' is one dictionary shared by all nodes.
''' </summary>
Public Class LIEGTreeNode
    Inherits TORTERIO.Wpf.Controls.VTreeView.TreeNode


   
    Private m_ID As String
    Private m_Parent As LIEGTreeNode
    Private m_Name As String
    Private m_Children As New List(Of TORTERIO.Wpf.Controls.VTreeView.TreeNode)
    Private m_AppSpace As Framework.Core.ApplicationSpace
    Private m_ds As TORTERIO.XMLStructure.TORTERIODataSource


    Public Shared IFImages As New Dictionary(Of String, Media.Imaging.BitmapImage)

    Public ReadOnly Property ID() As String
        Get
            Return m_ID
        End Get

    End Property
    Public ReadOnly Property Parent() As LIEGTreeNode
        Get
            Return m_Parent
        End Get
    End Property

    Public Overrides Property Name() As String

        Get
            Return m_Name
        End Get
        Set(value As String)
            m_Name = value
        End Set
    End Property


    Public Overrides ReadOnly Property Image() As System.Windows.Media.ImageSource
        Get
            Return Nothing
            End Get
    End Property

    Public Overrides ReadOnly Property ImageVisibility As System.Windows.Visibility
        

        Get
            If Image Is Nothing Then
                Return Windows.Visibility.Collapsed
            Else
                Return Windows.Visibility.Visible
            End If
        End Get
    End Property

    Public ReadOnly Property ImageSize() As Windows.Size
        Get
            If Not Image Is Nothing Then
                If CType(Image, Media.Imaging.BitmapImage).Height <> 0 Then
                    If CType(Image, Media.Imaging.BitmapImage).Height <= 16 Then
                        Return New Windows.Size(CType(Image, Media.Imaging.BitmapImage).Width, CType(Image, Media.Imaging.BitmapImage).Height)
                    ElseIf CType(Image, Media.Imaging.BitmapImage).Height > 16 Then
                        Return New Windows.Size(16, 16)
                    End If
                End If
            End If
            Return New Windows.Size(0, 0)
        End Get

    End Property
    Public Overrides ReadOnly Property Children() As System.Collections.Generic.ICollection(Of TORTERIO.Wpf.Controls.VTreeView.TreeNode)
        Get
            Return m_Children
        End Get
    End Property

    Public Sub New(ID As String, Name As String, Parent As LIEGTreeNode, appSpace As Framework.Core.ApplicationSpace, ds As TORTERIO.XMLStructure.TORTERIODataSource)
        Me.m_ID = ID
        Me.Name = Name
        m_Parent = Parent
        m_AppSpace = appSpace
        m_ds = ds
    End Sub

End Class
