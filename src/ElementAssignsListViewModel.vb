' Keeps the list of elements connected to the currently selected element and offers three commands
' on that list. A selection reaches it through the CommandExecutedEvent: an edit or view command
' that carries a single entry sets SelectedElement. QueryAssignedElements then reloads the list
' through DBLayerCPS and refreshes all command states. Deleting one or all connections re-runs the
' query so the list follows the database, and selecting a row hands it on to the object tree
' command. The overridden RaiseCanExecuteChanged is the one place where all three commands are
' re-evaluated together.
Imports TORTERIO.PlugInLib
Imports TORRANOR.Framework.Core
Imports TORTERIO.XMLStructure
Imports Unity
Imports Microsoft.Practices.Prism.Commands
Imports TORRANOR.Framework.Core.Events
Imports Microsoft.Practices.Prism.Events
Imports TORRANOR.Framework.Menu
Imports TORRANOR.Framework.Core.ModuleLayers.CPS

Public Class ElementAssignsListViewModel
    Inherits ViewModelBase

#Region "Variables"

    ' This Module shall Run the Plugins
    Private m_PluginManager As PlugInManager

    ''' <summary>
    ''' Holds Nothing when no element is selected or the query returned no rows, so the command
    ''' checks test for Nothing before reading Count.
    ''' </summary>
    Private m_AssignedElements As DataView
    Private m_SelectedAssignedElement As DataRowView
    Private m_SelectedAssignedElements As IList

#End Region

#Region "Properties"
    Public Property AssignedElements() As DataView
        Get
            Return m_AssignedElements
        End Get
        Set(value As DataView)
            m_AssignedElements = value
            OnPropertyChanged("AssignedElements")
        End Set
    End Property
    Public Property SelectedAssignedElement As DataRowView
        Get
            Return m_SelectedAssignedElement
        End Get
        Set(value As DataRowView)
            m_SelectedAssignedElement = value
            OnPropertyChanged("SelectedAssignedElement")
            ' Re-evaluates the commands each time the row selection changes.
            RaiseCanExecuteChanged()
        End Set
    End Property

    Public Property SelectedAssignedElements As IList
        Get
            Return m_SelectedAssignedElements
        End Get
        Set(value As IList)
            m_SelectedAssignedElements = value
        End Set
    End Property

#End Region

#Region "Constructor"

    Public Sub New(   _
                     ByVal Container As IUnityContainer, _
                     ByVal appSpace As ApplicationSpace, _
                     ByVal eventaggregator As IEventAggregator, _
                     ByVal ds As TORTERIODataSource, _
                     ByVal pm As PlugInManager)
        m_PluginManager = pm
        m_AppSpace = appSpace
        m_Container = Container
        m_ds = ds
        ' Subscribing with keepSubscriberReferenceAlive set to True makes the aggregator hold a
        ' strong reference, so the handler keeps firing even when nothing else references this
        ' view model.
        eventaggregator.GetEvent(Of CommandExecutedEvent).Subscribe(AddressOf OnCommandExecuted, True)
    End Sub

    ''' <summary>
    ''' Only the edit and view commands are handled. If the parameter is not a
    ''' SingleEntryCommandParameter, or carries no entry, the previous SelectedElement is kept and
    ''' the list is still re-queried for it.
    ''' </summary>
    Protected Overrides Sub OnCommandExecuted(ByVal e As CommandExecutedEventArgs)
        Select Case e.Command.Name
            Case "TORRANOR_Object_Edit", "TORRANOR_Object_View"
                If TypeOf e.Param Is SingleEntryCommandParameter Then
                    If CType(e.Param, SingleEntryCommandParameter).PIDXEntry IsNot Nothing Then
                        SelectedElement = CType(e.Param, SingleEntryCommandParameter).PIDXEntry
                    End If
                End If
                QueryAssignedElements()
                RaiseCanExecuteChanged()
        End Select
    End Sub

    ''' <summary>
    ''' Friend entry point so the owning assign view model can force a reload without reaching the
    ''' private query.
    ''' </summary>
    Friend Sub UpdateAssignedElements()
        QueryAssignedElements()
    End Sub

#End Region

#Region "Methods"
    Public Property SelectedElement As PIDXEntry
        Get
            Return m_SelectedElement
        End Get
        Set(ByVal value As PIDXEntry)
            m_SelectedElement = value
            OnPropertyChanged("SelectedElement")
            RaiseCanExecuteChanged()
        End Set
    End Property
    ''' <summary>
    ''' For a PIDXViewEntry with a non-empty OriginalHID, that value wins; otherwise the entry's own
    ''' HID is converted to text, and with no selection the result is String.Empty.
    ''' </summary>
    Public ReadOnly Property SelectedElementHID As String
        Get
            If m_SelectedElement IsNot Nothing Then
                If TypeOf m_SelectedElement Is PIDXViewEntry AndAlso CType(m_SelectedElement, PIDXViewEntry).OriginalHID <> String.Empty Then
                    Return CType(m_SelectedElement, PIDXViewEntry).OriginalHID
                Else
                    Return m_SelectedElement.HID.ToString
                End If
            Else
                Return String.Empty
            End If
        End Get
    End Property

    ''' <summary>
    ''' With no selection, or when the query returns Nothing or zero rows, the list is set to
    ''' Nothing. Any exception is logged and swallowed, and in that case AssignedElements is left as
    ''' it was.
    ''' </summary>
    Private Sub QueryAssignedElements()
        Try

            If m_SelectedElement IsNot Nothing Then
                Dim tbl As DataTable = DBLayerCPS.SelectStandardConnectedElements(m_ds, SelectedElementHID)
                If tbl IsNot Nothing AndAlso tbl.Rows.Count > 0 Then
                    AssignedElements = tbl.DefaultView
                Else
                    ' An empty result is stored as Nothing rather than as an empty view, which
                    ' disables delete-all and select.
                    AssignedElements = Nothing
                End If
            Else
                AssignedElements = Nothing
            End If

            RaiseCanExecuteChanged()

        Catch ex As Exception
            TORTERIO.LogHandler.LogError(GetType(ElementAssignsViewModel), "Fehler beim Laden der zugewiesenen Elemente.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The base notification runs first, then each command re-queries its CanExecute delegate.
    ''' </summary>
    Protected Overrides Sub RaiseCanExecuteChanged()
        MyBase.RaiseCanExecuteChanged()
        m_CommandDeleteAllConnections.RaiseCanExecuteChanged()
        m_CommandDeleteConnection.RaiseCanExecuteChanged()
        m_CommandSelectElement.RaiseCanExecuteChanged()

    End Sub

#End Region

#Region "DeleteConnection"

    ''' <summary>
    ''' Field initializers run before the constructor body, so the commands already exist when
    ''' RaiseCanExecuteChanged is first reached.
    ''' </summary>
    Private m_CommandDeleteConnection As New DelegateCommand(Of DataRowView)(AddressOf OnDeleteConnection, AddressOf OnCanDeleteConnection)

    Public ReadOnly Property CommandDeleteConnection As DelegateCommand(Of DataRowView)
        Get
            Return m_CommandDeleteConnection
        End Get
    End Property


    Private Sub OnDeleteConnection(ByVal param As DataRowView)
        ' The row's MediumID cell is taken as the connection's Guid, and that Guid is what gets
        ' deleted.
        Dim connID As Guid = param.Item("MediumID")
        ' An empty Guid skips the confirmation prompt entirely, so nothing is deleted.
        If connID <> Guid.Empty AndAlso MsgBox("Möchten sie die Verbindung zu dem ausgewählten Element wirklich löschen?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Verbindung löschen...") = MsgBoxResult.Yes Then
            DBLayerCPS.DeleteConnection(m_ds, connID)
            QueryAssignedElements()
        End If
    End Sub

    ''' <summary>
    ''' Enabled only for a non-null row whose MediumID is not Guid.Empty.
    ''' </summary>
    Private Function OnCanDeleteConnection(ByVal param As DataRowView) As Boolean
        If param IsNot Nothing Then
            Dim connID As Guid = param.Item("MediumID")
            If connID <> Guid.Empty Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

#End Region

#Region "DeleteAllConnections"
    Private m_CommandDeleteAllConnections As New DelegateCommand(Of Object)(AddressOf OnDeleteAllConnections, AddressOf OnCanDeleteAllConnections)

    Public ReadOnly Property CommandDeleteAllConnections As DelegateCommand(Of Object)
        Get
            Return m_CommandDeleteAllConnections
        End Get
    End Property

    Private Sub OnDeleteAllConnections(ByVal param As Object)
        If MsgBox("Möchten sie alle Verbindungen zu dem ausgewählten Element wirklich löschen?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Alle Verbindungen löschen...") = MsgBoxResult.Yes Then
            ' Deletes one connection per row in the current view, skipping empty IDs, and
            ' re-queries only once after the loop.
            For Each row As DataRowView In AssignedElements
                Dim connID As Guid = row("MediumID")
                If connID <> Guid.Empty Then
                    DBLayerCPS.DeleteConnection(m_ds, connID)
                End If
            Next
            QueryAssignedElements()
        End If
        
    End Sub

    ''' <summary>
    ''' Ignores its parameter and is enabled whenever the list holds at least one row.
    ''' </summary>
    Private Function OnCanDeleteAllConnections(ByVal param As Object) As Boolean
        If AssignedElements IsNot Nothing AndAlso AssignedElements.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

#End Region

#Region "SelectElement"
    Private m_CommandSelectElement As New DelegateCommand(Of DataRowView)(AddressOf OnSelectElement, AddressOf OnCanSelectElement)

    Public ReadOnly Property CommandSelectElement As DelegateCommand(Of DataRowView)
        Get
            Return m_CommandSelectElement
        End Get
    End Property

    ''' <summary>
    ''' Builds a HID from the row's HID column, loads the matching entry and passes its HID, GUID
    ''' and the entry itself to the object tree command.
    ''' </summary>
    Private Sub OnSelectElement(ByVal param As DataRowView)
        If param IsNot Nothing Then
            Dim pidx = DataElements.SelectElement(m_ds, New HID(param("HID")), "")
            m_AppSpace.GetCommand("TORRANOR_SelectInObjectTree").Execute(New SingleEntryCommandParameter(pidx.HID, pidx.GUID, pidx))

        End If
    End Sub

    ''' <summary>
    ''' Depends only on the list being non-empty and not on the row, so a null row can still enable
    ''' the command; OnSelectElement then does nothing.
    ''' </summary>
    Private Function OnCanSelectElement(ByVal param As DataRowView) As Boolean
        If AssignedElements IsNot Nothing AndAlso AssignedElements.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
#End Region


End Class
