' Backs a three-level editor: interface definitions, the element types assigned to each interface,
' and the connection points assigned to each interface and type pair. Choosing an interface loads
' its types, and choosing a type loads its connection points, so each list follows the selection
' above it. All data access goes through DBLayerCPS with the data source given to the constructor,
' and an interface is identified throughout by its Name and Beschreibung values together. Assign
' commands open an AssignSelector dialog listing candidates not yet assigned, write each chosen
' row, then reload the affected list.
Imports System.Data
Imports TORRANOR.Framework.Core.ModuleLayers.CPS
Imports TORTERIO
Imports TORTERIO.XMLStructure
Imports TORRANOR.Framework.Core
Imports Microsoft.Practices.Prism.Commands
Imports TORRANOR.Framework.Core.Domain.CPS

Public Class InterfacesViewModel
    Inherits ViewModelBase

#Region " Static Definitions "

    ' Variables - Interface Groups

    Private m_Interfaces As DataView
    Public Property Interfaces As DataView
        Get
            Return m_Interfaces
        End Get
        Set(value As DataView)
            m_Interfaces = value
            OnPropertyChanged("Interfaces")
        End Set
    End Property

    ' Variables - Types to Interface

    Private m_Types As DataView
    Public Property Types As DataView
        Get
            Return m_Types
        End Get
        Set(value As DataView)
            m_Types = value
            OnPropertyChanged("Types")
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

    Private m_SelectedInterface As DataRowView
    ''' <summary>
    ''' A row counts as usable only when both key columns hold values; otherwise Types is cleared so
    ''' LoadTypes is never called with a DBNull key part.
    ''' </summary>
    Public Property SelectedInterface As DataRowView
        Get
            Return m_SelectedInterface
        End Get
        Set(value As DataRowView)
            m_SelectedInterface = value
            If Not SelectedInterface Is Nothing AndAlso _
               Not IsDBNull(SelectedInterface.Item("Name")) AndAlso _
               Not IsDBNull(SelectedInterface.Item("Beschreibung")) Then
                LoadTypes()
            Else
                Types = Nothing
            End If
            ' The type-assign check uses the same key test as this setter, so it is re-evaluated
            ' whenever the interface selection changes.
            CommandTypeAssign.RaiseCanExecuteChanged()
            OnPropertyChanged("SelectedInterface")
        End Set
    End Property

    Private m_SelectedType As DataRowView
    ''' <summary>
    ''' LoadConnectionPoints reads the interface key as well as TYPE_UID, so it relies on
    ''' SelectedInterface being set whenever a type is chosen.
    ''' </summary>
    Public Property SelectedType As DataRowView
        Get
            Return m_SelectedType
        End Get
        Set(value As DataRowView)
            m_SelectedType = value
            If Not SelectedType Is Nothing Then
                LoadConnectionPoints()
            Else
                ConnectionPoints = Nothing
            End If
            ' CP assignment needs both an interface and a type, so it is re-evaluated on every
            ' type change.
            CommandCPAssign.RaiseCanExecuteChanged()
            OnPropertyChanged("SelectedType")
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

    Private m_CommandNewInterface As DelegateCommand(Of Object)
    Public ReadOnly Property CommandNewInterface As DelegateCommand(Of Object)
        Get
            Return m_CommandNewInterface
        End Get
    End Property

    Private m_CommandTypeAssign As DelegateCommand(Of Object)
    Public ReadOnly Property CommandTypeAssign As DelegateCommand(Of Object)
        Get
            Return m_CommandTypeAssign
        End Get
    End Property

    Private m_CommandCPAssign As DelegateCommand(Of Object)
    Public ReadOnly Property CommandCPAssign As DelegateCommand(Of Object)
        Get
            Return m_CommandCPAssign
        End Get
    End Property

    Private m_CommandCPUnassign As DelegateCommand(Of Object)
    Public ReadOnly Property CommandCPUnassign As DelegateCommand(Of Object)
        Get
            Return m_CommandCPUnassign
        End Get
    End Property

    Private m_CommandTypeUnassign As DelegateCommand(Of Object)
    Public ReadOnly Property CommandTypeUnassign As DelegateCommand(Of Object)
        Get
            Return m_CommandTypeUnassign
        End Get
    End Property

    Private m_CommandDeleteInterface As DelegateCommand(Of Object)
    Public ReadOnly Property CommandDeleteInterface As DelegateCommand(Of Object)
        Get
            Return m_CommandDeleteInterface
        End Get
    End Property

    Private m_CommandAssignImage As DelegateCommand(Of Object)
    Public ReadOnly Property CommandAssignImage As DelegateCommand(Of Object)
        Get
            Return m_CommandAssignImage
        End Get
    End Property

#End Region

    ''' <summary>
    ''' The commands are created before LoadInterfaces runs, so they already exist when selection
    ''' setters call RaiseCanExecuteChanged on them.
    ''' </summary>
    Public Sub New(ByVal ds As TORTERIODataSource)
        MyBase.New()
        m_ds = ds

        m_CommandNewInterface = New DelegateCommand(Of Object)(AddressOf OnNewInterface)
        m_CommandTypeAssign = New DelegateCommand(Of Object)(AddressOf OnTypeAssign, AddressOf OnCanTypeAssign)
        m_CommandCPAssign = New DelegateCommand(Of Object)(AddressOf OnCPAssign, AddressOf OnCanCPAssign)
        m_CommandCPUnassign = New DelegateCommand(Of Object)(AddressOf OnCPUnassign, AddressOf OnCanCPUnassign)
        m_CommandTypeUnassign = New DelegateCommand(Of Object)(AddressOf OnTypeUnassign, AddressOf OnCanTypeUnassign)
        m_CommandDeleteInterface = New DelegateCommand(Of Object)(AddressOf OnDeleteInterface, AddressOf OnCanDeleteInterface)
        m_CommandAssignImage = New DelegateCommand(Of Object)(AddressOf OnAssignImage, AddressOf OnCanAssignImage)

        LoadInterfaces()
    End Sub

    Public Sub LoadInterfaces()
        ' Each call fetches a fresh table and exposes its DefaultView; the previous view is
        ' replaced rather than merged.
        Interfaces = DBLayerCPS.SelectInterfaceDefinitions(m_ds).DefaultView
    End Sub

    Private Sub LoadTypes()
        ' Passes both parts of the interface key; the SelectedInterface setter only calls this
        ' when neither part is DBNull.
        Types = DBLayerCPS.SelectTypesFromInterface(m_ds, SelectedInterface.Item("Name"), SelectedInterface.Item("Beschreibung")).DefaultView
    End Sub

    Public Sub LoadConnectionPoints()
        ' Connection points are looked up per interface and type pair, using Name, Beschreibung
        ' and TYPE_UID together.
        ConnectionPoints = DBLayerCPS.SelectConnectionPointsForInterface(m_ds, SelectedInterface.Item("Name"), SelectedInterface.Item("Beschreibung"), SelectedType.Item("TYPE_UID")).DefaultView
    End Sub

    Private Sub OnNewInterface(ByVal param As Object)
        ' If the added row's Name or Beschreibung is still DBNull, selecting it leaves Types empty
        ' and keeps type assignment and deletion disabled.
        Interfaces.AddNew()
    End Sub

    Private Sub OnTypeAssign(ByVal param As Object)
        Try
            ' The dialog is filled with only the types not yet assigned to the selected interface.
            Dim dlg As FDialog = FDialog.CreateDialog(Of AssignSelector)("Elementvorlage hinzufügen", m_Container)
            DirectCast(dlg.Content, AssignSelector).Types = DBLayerCPS.SelectUnassignedTypesForInterface(m_ds, SelectedInterface.Item("Name"), SelectedInterface.Item("Beschreibung")).DefaultView
            dlg.SizeToContent = Windows.SizeToContent.WidthAndHeight
            If dlg.ShowDialog Then
                Dim selTypes As IList = DirectCast(dlg.Content, AssignSelector).SelectedTypes
                ' Each selected row is written by a separate call; an exception ends the loop,
                ' skips the reload and is reported by the Catch below.
                For Each dgvItem As DataRowView In selTypes
                    DBLayerCPS.AssignTypeToInterface(m_ds, SelectedInterface.Item("Name"), SelectedInterface.Item("Beschreibung"), dgvItem.Item("TYPE_UID"))
                Next
                ' The list is reloaded only when the dialog was confirmed.
                LoadTypes()
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(InterfacesViewModel), "Fehler beim Zuweisen!", ex)
        End Try
    End Sub

    Private Function OnCanTypeAssign(ByVal param As Object) As Boolean
        Return Not SelectedInterface Is Nothing AndAlso
               Not IsDBNull(SelectedInterface.Item("Name")) AndAlso
               Not IsDBNull(SelectedInterface.Item("Beschreibung"))
    End Function

    Private Sub OnCPAssign(ByVal param As Object)
        Dim dlg As FDialog = FDialog.CreateDialog(Of AssignSelector)("Verbindungspunkt hinzufügen", m_Container)
        Dim sel As AssignSelector = DirectCast(dlg.Content, AssignSelector)
        ' GetIntID turns the interface and type pair into a single id, which selects the
        ' connection point definitions offered in the dialog.
        sel.Types = DBLayerCPS.SelectConnectionPointDefinitionsForAssign(m_ds, DBLayerCPS.GetIntID(m_ds, SelectedInterface.Item("Name"), SelectedInterface.Item("Beschreibung"), SelectedType.Item("TYPE_UID"))).DefaultView
        dlg.SizeToContent = Windows.SizeToContent.WidthAndHeight
        If dlg.ShowDialog Then
            Dim selTypes As IList = DirectCast(dlg.Content, AssignSelector).SelectedTypes
            For Each dgvItem As DataRowView In selTypes
                ' Each chosen definition is assigned by its UID under the current interface and
                ' type; this handler has no Try block, so an exception propagates out of the
                ' command.
                DBLayerCPS.AssignCPToInterface(m_ds, SelectedInterface.Item("Name"), SelectedInterface.Item("Beschreibung"), SelectedType.Item("TYPE_UID"), dgvItem.Item("UID"))
            Next
            LoadConnectionPoints()
        End If
    End Sub

    Private Function OnCanCPAssign(ByVal param As Object)
        Return Not SelectedInterface Is Nothing AndAlso Not SelectedType Is Nothing
    End Function

    Private Sub OnCPUnassign(ByVal param As Object)
        DBLayerCPS.UnassignCPToInterface(m_ds, SelectedInterface.Item("Name"), SelectedInterface.Item("Beschreibung"), SelectedType.Item("TYPE_UID"), SelectedCP.Item("UID"))
        LoadConnectionPoints()
    End Sub

    Private Function OnCanCPUnassign(ByVal param As Object) As Boolean
        ' A connection point can be unassigned only while the selected type has no instances; the
        ' check queries the database each time the command is evaluated.
        If Not SelectedCP Is Nothing Then
            Return Not DBLayerCPS.HasTypeInstances(m_ds, SelectedType.Item("TYPE_UID"))
        Else
            Return False
        End If
    End Function

    Private Sub OnTypeUnassign(ByVal param As Object)
        DBLayerCPS.UnassignTypeToInterface(m_ds, SelectedInterface.Item("Name"), SelectedInterface.Item("Beschreibung"), SelectedType.Item("TYPE_UID"))
        LoadTypes()
    End Sub

    Private Function OnCanTypeUnassign(ByVal param As Object) As Boolean
        If Not SelectedType Is Nothing Then
            ' A type can be removed from the interface only when no connection points remain for
            ' this pair and the type has no instances, so its connection points must be unassigned
            ' first.
            Return Not DBLayerCPS.HasInterfaceCPAssigned(m_ds, SelectedInterface.Item("Name"), SelectedInterface.Item("Beschreibung"), SelectedType.Item("TYPE_UID")) AndAlso
                   Not DBLayerCPS.HasTypeInstances(m_ds, SelectedType.Item("TYPE_UID"))
        Else
            Return False
        End If
    End Function

    Private Sub OnDeleteInterface(ByVal param As Object)
        DBLayerCPS.DeleteInterface(m_ds, SelectedInterface.Item("Name"), SelectedInterface.Item("Beschreibung"))
        ' Reloading replaces Interfaces with a fresh view from the database.
        LoadInterfaces()
    End Sub

    Private Function OnCanDeleteInterface(ByVal param As Object) As Boolean
        If Not SelectedInterface Is Nothing AndAlso
           Not IsDBNull(SelectedInterface.Item("Name")) AndAlso
           Not IsDBNull(SelectedInterface.Item("Beschreibung")) Then
            ' Deletion is offered only after every type has been unassigned from the interface.
            Return Not DBLayerCPS.HasInterfaceTypesAssigned(m_ds, SelectedInterface.Item("Name"), SelectedInterface.Item("Beschreibung"))
        Else
            Return False
        End If
    End Function

    Private Sub OnAssignImage(ByVal param As Object)
        Try
            Dim dlgLoad As New Microsoft.Win32.OpenFileDialog()
            ' The filter limits the dialog to GIF, JPEG, PNG and BMP files.
            dlgLoad.Filter = "Bilder|*.gif;*.jpg;*.png;*.bmp"
            If dlgLoad.ShowDialog Then
                ' The image is stored and linked using the literal OD_Interface and the interface
                ' Name; Beschreibung plays no part in this link.
                Dim newUid As Guid = DataImages.InsertAndAssignImage(m_ds, m_AppSpace.InfrastructureContainer, dlgLoad.FileName, "OD_Interface", SelectedInterface.Item("Name"))
                MsgBox("Bilde(r) wurden erfolgreich zugewiesen.", vbInformation + vbOKOnly, "Bild zuweisen...")
                ' ElementNode.IFImages caches images by interface Name: an existing entry is
                ' overwritten, otherwise one is added, so assigning a second image to the same
                ' Name replaces the first in the cache.
                If ElementNode.IFImages.ContainsKey(SelectedInterface.Item("Name")) Then
                    ' The image is read back by its new UID and cast to BitmapImage; if it is
                    ' another type, DirectCast throws and the Catch below reports it.
                    ElementNode.IFImages.Item(SelectedInterface.Item("Name")) = DirectCast(DataImages.SelectImage(m_ds, newUid).Image, System.Windows.Media.Imaging.BitmapImage)
                Else
                    ElementNode.IFImages.Add(SelectedInterface.Item("Name"), DirectCast(DataImages.SelectImage(m_ds, newUid).Image, System.Windows.Media.Imaging.BitmapImage))
                End If
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(InterfacesViewModel), "Fehler beim Bildzuweisen.", ex)
        End Try
    End Sub

    Private Function OnCanAssignImage(ByVal param As Object) As Boolean
        ' Only Name is required here, matching the key used for the image link and the cache.
        Return Not SelectedInterface Is Nothing AndAlso
               Not IsDBNull(SelectedInterface.Item("Name"))
    End Function
End Class
