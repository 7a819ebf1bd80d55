' Backs an editor for media and the connection points linked to each medium. Selecting a medium
' that has a UID loads its connection points, and that loaded list also feeds the delete check.
' All data access goes through DBLayerCPS using the data source given to the constructor.
' Assigning opens an AssignSelector dialog listing connection points not yet linked to the medium,
' links each chosen one and reloads the list.
Imports System.Data
Imports TORRANOR.Framework.Core.ModuleLayers.CPS
Imports TORTERIO.XMLStructure
Imports TORRANOR.Framework.Core
Imports Microsoft.Practices.Prism.Commands

Public Class MedienViewModel
    Inherits ViewModelBase

#Region " Static Definitions "

    Private m_Medien As DataView
    Public Property Medien As DataView
        Get
            Return m_Medien
        End Get
        Set(value As DataView)
            m_Medien = value
            OnPropertyChanged("Medien")
        End Set
    End Property

    Private m_ConnectionPoints As DataView
    Public Property ConnectionPoints As DataView
        Get
            Return m_ConnectionPoints
        End Get
        Set(value As DataView)
            m_ConnectionPoints = value
            OnPropertyChanged("ConnectionPoints")
        End Set
    End Property

    ' Variables - Selected Values

    Private WithEvents m_SelectedMedium As DataRowView
    Public Property SelectedMedium As DataRowView
        Get
            Return m_SelectedMedium
        End Get
        Set(value As DataRowView)
            m_SelectedMedium = value
            ' A row whose UID is DBNull clears the connection point list instead of querying with
            ' a null key.
            If Not SelectedMedium Is Nothing AndAlso Not IsDBNull(SelectedMedium.Item("UID")) Then
                LoadConnectionPoints()
            Else
                ConnectionPoints = Nothing
            End If
            ' Assignment shares this UID test, so it is re-evaluated on every medium change.
            CommandCPAssign.RaiseCanExecuteChanged()
            OnPropertyChanged("SelectedMedium")
        End Set
    End Property

    Private m_SelectedCP As DataRowView
    Public Property SelectedCP As DataRowView
        Get
            Return m_SelectedCP
        End Get
        Set(value As DataRowView)
            m_SelectedCP = value
            OnPropertyChanged("SelectedCP")
        End Set
    End Property

    ' DelegateCommands

    Private m_CommandNewMedium As DelegateCommand(Of Object)
    Public ReadOnly Property CommandNewMedium As DelegateCommand(Of Object)
        Get
            Return m_CommandNewMedium
        End Get
    End Property

    Private m_CommandCPAssign As DelegateCommand(Of Object)
    Public ReadOnly Property CommandCPAssign As DelegateCommand(Of Object)
        Get
            Return m_CommandCPAssign
        End Get
    End Property

    Private m_CommandDeleteMedium As DelegateCommand(Of Object)
    Public ReadOnly Property CommandDeleteMedium As DelegateCommand(Of Object)
        Get
            Return m_CommandDeleteMedium
        End Get
    End Property

    Private m_CommandCPUnassign As DelegateCommand(Of Object)
    Public ReadOnly Property CommandCPUnassign As DelegateCommand(Of Object)
        Get
            Return m_CommandCPUnassign
        End Get
    End Property

#End Region


    ''' <summary>
    ''' Commands are created before loading so they exist when the SelectedMedium setter calls
    ''' RaiseCanExecuteChanged.
    ''' </summary>
    Public Sub New(ByVal ds As TORTERIODataSource)
        MyBase.New()
        m_ds = ds

        m_CommandNewMedium = New DelegateCommand(Of Object)(AddressOf OnNewMedium)
        m_CommandCPAssign = New DelegateCommand(Of Object)(AddressOf OnCPAssign, AddressOf OnCanCPAssign)
        m_CommandDeleteMedium = New DelegateCommand(Of Object)(AddressOf OnDeleteMedium, AddressOf OnCanDeleteMedium)
        m_CommandCPUnassign = New DelegateCommand(Of Object)(AddressOf OnCPUnassign, AddressOf OnCanCPUnassign)

        LoadMedien()
    End Sub

    Public Sub LoadMedien()
        Medien = DBLayerCPS.SelectMedien(m_ds).DefaultView
    End Sub

    Private Sub LoadConnectionPoints()
        ConnectionPoints = DBLayerCPS.SelectCPForMedium(m_ds, SelectedMedium.Item("UID")).DefaultView
    End Sub

    Private Sub OnNewMedium(ByVal param As Object)
        ' A new row whose UID is DBNull keeps assignment and deletion disabled until it has a UID.
        Medien.AddNew()
    End Sub

    Private Sub OnCPAssign(ByVal param As Object)
        Dim dlg As FDialog = FDialog.CreateDialog(Of AssignSelector)("Verbindungspunkt hinzufügen", m_Container)
        Dim sel As AssignSelector = DirectCast(dlg.Content, AssignSelector)
        sel.Types = DBLayerCPS.SelectUnassignedCPForMedium(m_ds, SelectedMedium.Item("UID")).DefaultView
        dlg.SizeToContent = Windows.SizeToContent.WidthAndHeight
        If dlg.ShowDialog Then
            Dim selTypes As IList = DirectCast(dlg.Content, AssignSelector).SelectedTypes
            ' Each chosen connection point is linked by its UID in a separate call; with no Try
            ' block, an exception ends the loop and skips the reload.
            For Each dgvItem As DataRowView In selTypes
                DBLayerCPS.AssignMediumToCP(m_ds, SelectedMedium.Item("UID"), dgvItem.Item("UID"))
            Next
            LoadConnectionPoints()
        End If
    End Sub

    Private Function OnCanCPAssign(ByVal param As Object)
        Return Not SelectedMedium Is Nothing AndAlso Not IsDBNull(SelectedMedium.Item("UID"))
    End Function

    Private Sub OnDeleteMedium(ByVal param As Object)
        DBLayerCPS.DeleteMedium(m_ds, SelectedMedium.Item("UID"))
        LoadMedien()
    End Sub

    Private Function OnCanDeleteMedium(ByVal param As Object) As Boolean
        If Not SelectedMedium Is Nothing AndAlso
           Not IsDBNull(SelectedMedium.Item("UID")) Then
            ' Deletion needs no medium instances and an empty connection point list, which the
            ' setter loaded for this UID; for example, with two linked points both must be
            ' unassigned before the medium can be deleted.
            Return Not DBLayerCPS.HasMediumInstances(m_ds, SelectedMedium.Item("UID")) AndAlso ConnectionPoints.Count = 0
        Else
            Return False
        End If
    End Function

    Private Sub OnCPUnassign(ByVal param As Object)
        ' Reloading after the unlink keeps ConnectionPoints.Count current for the delete check.
        DBLayerCPS.UnassignMediumToCP(m_ds, SelectedMedium.Item("UID"), SelectedCP.Item("UID"))
        LoadConnectionPoints()
    End Sub

    Private Function OnCanCPUnassign(ByVal param As Object) As Boolean
        If Not SelectedCP Is Nothing Then
            ' Unassigning is refused while a connection exists for this medium and connection
            ' point pair.
            Return Not DBLayerCPS.ExistsConnection(m_ds, SelectedMedium.Item("UID"), SelectedCP.Item("UID"))
        Else
            Return False
        End If
    End Function
End Class
