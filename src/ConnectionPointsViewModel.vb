' Holds the connection point list and, for the selected point, its assigned media and interfaces,
' all loaded through DBLayerCPS from the data source given to the constructor. Setting SelectedCP
' drives the dependent lists: a stored row reloads both, and anything else clears them. Four
' DelegateCommands add a row, assign media through an AssignSelector dialog, unassign a medium and
' delete a point. Their can-execute checks read the current selection, so the selection must be
' set before the commands are evaluated.
Imports TORRANOR.Framework.Core.ModuleLayers.CPS
Imports TORRANOR.Framework.Core
Imports TORTERIO.XMLStructure
Imports Microsoft.Practices.Prism.Commands

Public Class ConnectionPointsViewModel
    Inherits ViewModelBase

    Private m_ConnectionPoints As Data.DataView
    Public Property ConnectionPoints() As Data.DataView
        Get
            Return m_ConnectionPoints
        End Get
        Set(value As Data.DataView)
            m_ConnectionPoints = value
            OnPropertyChanged("ConnectionPoints")
        End Set
    End Property

    Private m_Medien As Data.DataView
    Public Property Medien() As Data.DataView
        Get
            Return m_Medien
        End Get
        Set(value As Data.DataView)
            m_Medien = value
            OnPropertyChanged("Medien")
        End Set
    End Property

    Private m_Interfaces As Data.DataView
    Public Property Interfaces() As Data.DataView
        Get
            Return m_Interfaces
        End Get
        Set(value As Data.DataView)
            m_Interfaces = value
            OnPropertyChanged("Interfaces")
        End Set
    End Property

    Private m_SelectedCP As Data.DataRowView
    Public Property SelectedCP() As Data.DataRowView
        Get
            Return m_SelectedCP
        End Get
        Set(value As Data.DataRowView)
            m_SelectedCP = value
            ' A row made by AddNew has a DBNull UID until it is stored, so it gets no dependent
            ' lists, because the per-point queries need a UID.
            If SelectedCP IsNot Nothing AndAlso Not IsDBNull(SelectedCP("UID")) Then
                LoadMedien()
                LoadInterfaces()
            Else
                Medien = Nothing
                Interfaces = Nothing
            End If
            ' OnCanMediumAssign depends on the selection just set, so the assign command is
            ' re-queried here.
            CommandMediumAssign.RaiseCanExecuteChanged()
            OnPropertyChanged("SelectedCP")
        End Set
    End Property

    Private m_SelectedMedium As Data.DataRowView
    Public Property SelectedMedium() As Data.DataRowView
        Get
            Return m_SelectedMedium
        End Get
        Set(value As Data.DataRowView)
            m_SelectedMedium = value
            OnPropertyChanged("SelectedMedium")
        End Set
    End Property

    Private m_SelectedInterface As Data.DataRowView
    Public Property SelectedInterface() As Data.DataRowView
        Get
            Return m_SelectedInterface
        End Get
        Set(value As Data.DataRowView)
            m_SelectedInterface = value
            OnPropertyChanged("SelectedInterface")
        End Set
    End Property

    Private m_CommandNewCP As DelegateCommand(Of Object)
    Public ReadOnly Property CommandNewCP() As DelegateCommand(Of Object)
        Get
            Return m_CommandNewCP
        End Get
    End Property

    Private m_CommandMediumAssign As DelegateCommand(Of Object)
    Public ReadOnly Property CommandMediumAssign() As DelegateCommand(Of Object)
        Get
            Return m_CommandMediumAssign
        End Get
    End Property

    Private m_CommandMediumUnassign As DelegateCommand(Of Object)
    Public ReadOnly Property CommandMediumUnassign() As DelegateCommand(Of Object)
        Get
            Return m_CommandMediumUnassign
        End Get
    End Property

    Private m_CommandDeleteCP As DelegateCommand(Of Object)
    Public ReadOnly Property CommandDeleteCP() As DelegateCommand(Of Object)
        Get
            Return m_CommandDeleteCP
        End Get
    End Property

    Public Sub New(ds As TORTERIODataSource)
        MyBase.New()
        ' The commands are built before anything else runs because the SelectedCP setter calls
        ' CommandMediumAssign.RaiseCanExecuteChanged, which would fail on Nothing.
        m_ds = ds

        m_CommandNewCP = New DelegateCommand(Of Object)(AddressOf OnNewCP)
        m_CommandMediumAssign = New DelegateCommand(Of Object)(AddressOf OnMediumAssign, AddressOf OnCanMediumAssign)
        m_CommandMediumUnassign = New DelegateCommand(Of Object)(AddressOf OnMediumUnassign, AddressOf OnCanMediumUnassign)
        m_CommandDeleteCP = New DelegateCommand(Of Object)(AddressOf OnDeleteCP, AddressOf OnCanDeleteCP)

        LoadConnectionPoints()

    End Sub

    Sub LoadConnectionPoints()
        ' The grid binds to the table's DefaultView, and replacing the view raises
        ' ConnectionPoints so bindings pick up the fresh rows.
        ConnectionPoints = DBLayerCPS.SelectConnectionPoints(m_ds).DefaultView
    End Sub

    Private Sub LoadMedien()
        ' Needs a selected point with a non-null UID; both callers check this first.
        Medien = DBLayerCPS.SelectMedienForCP(m_ds, SelectedCP("UID")).DefaultView
    End Sub

    Private Sub LoadInterfaces()
        Interfaces = DBLayerCPS.SelectInterfacesForCP(m_ds, SelectedCP("UID")).DefaultView
    End Sub


    ' Neuer Leistungspunkt in der Liste als letzter Eintrag
    Private Sub OnNewCP(param As Object)
        ' The new row is only added to the view and has no UID; nothing is written to the data
        ' source here.
        ConnectionPoints.AddNew()
    End Sub

    ' Medium dem Leistungspunkt zuweisen
    Private Sub OnMediumAssign(param As Object)

        Dim f = FDialog.CreateDialog(Of AssignSelector)("Medium hinzufügen", m_Container)
        With CType(f.Content, AssignSelector)

            ' Only media not yet assigned to this point are offered.
            .Types = DBLayerCPS.SelectUnassignedMediumForCP(m_ds, SelectedCP("UID")).DefaultView

        End With
        f.SizeToContent = System.Windows.SizeToContent.WidthAndHeight

        ' ShowDialog returns a nullable Boolean, and a Nothing result is treated like False, so
        ' nothing is assigned.
        If f.ShowDialog() Then

            ' Alle ausgewählten Elemente zuweisen
            Dim lst = CType(f.Content, AssignSelector).SelectedTypes
            ' Each selected row is assigned with its own call; an empty selection assigns nothing
            ' but the list is still reloaded.
            For Each item As Data.DataRowView In lst
                DBLayerCPS.AssignMediumToCP(m_ds, item("UID"), SelectedCP("UID"))
            Next

            ' Liste aktualisieren
            LoadMedien()

        End If

    End Sub

    Private Function OnCanMediumAssign(param As Object) As Boolean
        ' A point is selected and stored: a new row has no UID yet.
        Return SelectedCP IsNot Nothing AndAlso Not IsDBNull(SelectedCP("UID"))
    End Function

    ' Medium dem Leistungspunkt entfernen
    Private Sub OnMediumUnassign(param As Object)

        ' Removes the link for the chosen medium and point, then reloads the media so the grid
        ' reflects the stored state.
        DBLayerCPS.UnassignMediumToCP(m_ds, SelectedMedium("UID"), SelectedCP("UID"))

        ' Liste aktualisieren
        LoadMedien()


    End Sub

    Private Function OnCanMediumUnassign(param As Object) As Boolean

        If SelectedMedium IsNot Nothing Then
            ' Unassigning is allowed only when ExistsConnection returns false for this medium and
            ' point pair.
            Return Not DBLayerCPS.ExistsConnection(m_ds, SelectedMedium("UID"), SelectedCP("UID"))
        End If

        Return False

    End Function

    ' Leistungspunkt löschen
    Private Sub OnDeleteCP(param As Object)

        DBLayerCPS.DeleteConnectionPoint(m_ds, SelectedCP("UID"))
        ' The whole list is reloaded so the deleted point disappears from the grid.
        LoadConnectionPoints()

    End Sub

    ' Leistungspunkt löschen ist nur dann möglich, wenn keine Instanz des LP vorhanden ist
    Private Function OnCanDeleteCP(param As Object) As Boolean

        If SelectedCP IsNot Nothing AndAlso Not IsDBNull(SelectedCP("UID")) Then

            ' Example: a point with no instances but one assigned medium gives Medien.Count = 1,
            ' so deletion is refused until the medium is unassigned.
            Return Not DBLayerCPS.HasCPInstances(m_ds, SelectedCP("UID")) AndAlso Medien.Count = 0 AndAlso Interfaces.Count = 0

        End If

        ' Nothing selected, or an unsaved row without a UID, never allows deletion.
        Return False

    End Function

End Class
