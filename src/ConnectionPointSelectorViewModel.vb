' Backs a dialog where the user picks a medium, then one connection point in a source tree and one
' in a sink tree. Loading the medium list selects its first row. Each later medium change walks
' both trees, shows only the connection points that the data layer accepts for that medium, and
' clears earlier picks. The save command is enabled only when both points and a medium are set and
' the data layer validates the connection. Running it sets the dialog result and raises the OK
' event.
Imports System.ComponentModel
Imports System.Data
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.Domain.CPS
Imports TORRANOR.Framework.Core.ModuleLayers.CPS
Imports Microsoft.Practices.Prism.Commands

Public Class ConnectionPointSelectorViewModel

    Inherits DialogViewModel

    ''' <summary>
    ''' Roots of the two trees the user picks from. HideCP walks them again on every medium change
    ''' once both are set.
    ''' </summary>
    Private m_Source As ElementNode
    Private m_Sink As ElementNode
    ''' <summary>
    ''' The picked points. Their ID strings are parsed into Guids by OnCanSave.
    ''' </summary>
    Private m_SourceCP As ElementNode
    Private m_SinkCP As ElementNode

    ''' <summary>
    ''' Rows of medium definitions. The selected row's "UID" column is what OnCanSave and HideCP
    ''' pass to the data layer.
    ''' </summary>
    Private m_MediumList As DataView
    Private m_Medium As DataRowView

    Private m_CommandSave As DelegateCommand(Of String)

    Public Property MediumList As DataView
        Get
            Return m_MediumList
        End Get
        Set(ByVal value As DataView)
            m_MediumList = value
            ' Assigning through the Medium property runs its setter, so a new list selects its
            ' first row, or Nothing when empty, which leaves save disabled.
            If m_MediumList.Count > 0 Then
                Medium = m_MediumList(0)
            Else
                Medium = Nothing
            End If
            OnPropertyChanged("MediumList")
        End Set
    End Property

    Public Property Medium As DataRowView
        Get
            Return m_Medium
        End Get
        Set(ByVal value As DataRowView)
            m_Medium = value
            OnPropertyChanged("Medium")
            ' A new medium re-filters both trees and clears the chosen points, since earlier
            ' picks may not support it. This only runs for a medium once Source and Sink are both
            ' set; without a medium, save stays disabled.
            If m_Medium IsNot Nothing AndAlso Source IsNot Nothing AndAlso Sink IsNot Nothing Then
                HideCP(Source)
                HideCP(Sink)
                SourceCP = Nothing
                SinkCP = Nothing
            End If
            ' Re-evaluates OnCanSave, which may query the data layer to validate the current pair.
            m_CommandSave.RaiseCanExecuteChanged()
        End Set
    End Property

    Public Property Source As ElementNode
        Get
            Return m_Source
        End Get
        Set(ByVal value As ElementNode)
            m_Source = value
            OnPropertyChanged("Source")
        End Set
    End Property

    Public Property Sink As ElementNode
        Get
            Return m_Sink
        End Get
        Set(ByVal value As ElementNode)
            m_Sink = value
            OnPropertyChanged("Sink")
        End Set
    End Property

    Public Property SourceCP As ElementNode
        Get
            Return m_SourceCP
        End Get
        Set(ByVal value As ElementNode)
            m_SourceCP = value
            OnPropertyChanged("SourceCP")
            m_CommandSave.RaiseCanExecuteChanged()
        End Set
    End Property

    Public Property SinkCP As ElementNode
        Get
            Return m_SinkCP
        End Get
        Set(ByVal value As ElementNode)
            m_SinkCP = value
            OnPropertyChanged("SinkCP")
            m_CommandSave.RaiseCanExecuteChanged()
        End Set
    End Property

    Public ReadOnly Property CommandSave() As DelegateCommand(Of String)
        Get
            Return m_CommandSave
        End Get
    End Property

    Public Sub New(ByVal ds As TORTERIO.XMLStructure.TORTERIODataSource)
        m_ds = ds
        ' The command must exist before LoadMediumList, because the Medium setter it triggers
        ' calls RaiseCanExecuteChanged on it.
        m_CommandSave = New DelegateCommand(Of String)(AddressOf OnSave, AddressOf OnCanSave)
        ' Source and Sink are still Nothing here, so this first medium selection filters no tree.
        LoadMediumList()
    End Sub

    Public Sub LoadMediumList()
        MediumList = DBLayerCPS.SelectMediumDefinitions(m_ds).DefaultView
    End Sub

    Private Sub OnSave(param As String)
        m_DialogResult = True
        RaiseOKEvent(Me, New EventArgs())
    End Sub

    Private Function OnCanSave(param As String) As Boolean
        If (SourceCP IsNot Nothing AndAlso SinkCP IsNot Nothing AndAlso Medium IsNot Nothing) Then
            ' IDs are held as strings and parsed into Guids here; the medium is passed as its
            ' "UID" column value.
            Return DBLayerCPS.ValidateConnection(m_ds, New System.Guid(SourceCP.ID), New System.Guid(SinkCP.ID), Medium("UID"))
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Depth-first walk. A connection point node is shown or collapsed by whether the data layer
    ''' accepts it for the current medium, and its own children are not visited. Any other node
    ''' keeps its visibility, and only its children are checked.
    ''' </summary>
    Private Sub HideCP(ByVal Element As ElementNode)
        If Element.ElementType = ElementType.ConnectionPoint Then
            If DBLayerCPS.ValidateMediumCP(m_ds, New System.Guid(Element.ID), Medium("UID")) Then
                Element.Visibility = Windows.Visibility.Visible
            Else
                Element.Visibility = Windows.Visibility.Collapsed
            End If
        Else
            For Each Child As ElementNode In Element.Children
                HideCP(Child)
            Next
        End If
    End Sub
End Class
