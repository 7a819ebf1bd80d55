' Drives the command that opens a dialog for assigning elements to the element selected elsewhere
' in the application. It listens for executed object edit and view commands, remembers the entry
' they carried, and refreshes the command's enabled state. Before opening the dialog, it makes
' sure the element has a standard assignment interface instance and a connection point, creating
' each when missing. It then hands the dialog's view model the selected element and the same list
' view model this class holds.
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.ModuleLayers.CPS
Imports Microsoft.Practices.Prism.Commands
Imports Microsoft.Practices.Prism.Events
Imports Unity
Imports TORTERIO.XMLStructure
Imports TORTERIO.PlugInLib
Imports TORRANOR.Framework.Core.Events

Public Class ElementAssignsViewModel
    Inherits ViewModelBase

    Private m_PluginManager As PlugInManager
    Private m_ListViewModel As ElementAssignsListViewModel

    Private m_CommandAssignments As DelegateCommand(Of Object)

    Public Sub New(ByVal Container As IUnityContainer, ByVal appSpace As ApplicationSpace, ByVal eventaggregator As IEventAggregator, ByVal ds As TORTERIODataSource, ByVal pm As PlugInManager)
        ' Created before the subscription below, because OnCommandExecuted ends in
        ' RaiseCanExecuteChanged, which uses this command.
        m_CommandAssignments = New DelegateCommand(Of Object)(AddressOf OnAssignments, AddressOf OnCanAssignments)
        m_PluginManager = pm
        m_AppSpace = appSpace
        m_Container = Container
        m_ds = ds
        ' Passing True keeps the subscriber referenced strongly by the Prism event, so this view
        ' model stays subscribed while the event lives.
        eventaggregator.GetEvent(Of CommandExecutedEvent)().Subscribe(AddressOf OnCommandExecuted, True)
        ' Relies on m_Container, assigned just above.
        ListViewModel = m_Container.Resolve(Of ElementAssignsListViewModel)()
    End Sub

    Protected Overrides Sub OnCommandExecuted(ByVal e As CommandExecutedEventArgs)
        Select Case e.Command.Name
            Case "TORRANOR_Object_Edit", "TORRANOR_Object_View"
                ' A parameter of another type, or one without an entry, keeps the previous
                ' selection. The command state is refreshed either way.
                If TypeOf e.Param Is SingleEntryCommandParameter AndAlso TryCast(e.Param, SingleEntryCommandParameter).PIDXEntry IsNot Nothing Then
                    m_SelectedElement = TryCast(e.Param, SingleEntryCommandParameter).PIDXEntry
                End If
                Me.RaiseCanExecuteChanged()
        End Select
    End Sub

    Friend Sub UpdateAssignedElements()
        QueryAssignedElements()
    End Sub

    Public ReadOnly Property SelectedElementHID() As String
        Get
            If m_SelectedElement IsNot Nothing Then
                ' A PIDXViewEntry with a non-empty OriginalHID yields that value. Any other entry
                ' yields its own HID as text, and no selection yields an empty string.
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

    Private Sub QueryAssignedElements()
        ListViewModel.UpdateAssignedElements()
    End Sub

    Protected Overrides Sub RaiseCanExecuteChanged()
        m_CommandAssignments.RaiseCanExecuteChanged()
    End Sub


    Public ReadOnly Property CommandAssignments As DelegateCommand(Of Object)
        Get
            Return m_CommandAssignments
        End Get
    End Property

    Private Sub OnAssignments(ByVal param As Object)
        ' Checked first so that running the command again for the same element creates no second
        ' interface instance.
        If Not DBLayerCPS.ExistsInterfaceInstance(m_ds, FixedGUIDs.Standard_Zuweisung_Interface_DefID, SelectedElementHID) Then
            DBLayerCPS.CreateInterfaceInstance(m_ds, FixedGUIDs.Standard_Zuweisung_Interface_DefID, SelectedElementHID, String.Empty, "Standardverbindung")
        End If

        ' When no connection point is found, one is created under the interface row's UID, one HID
        ' level below the element. An element at level 3 gets its point at level 4.
        If DBLayerCPS.GetCPID(m_ds, SelectedElementHID) = Nothing Then
            Dim i_drv As DataRow = DBLayerCPS.SelectInterfaceInstance(m_ds, SelectedElementHID, FixedGUIDs.Standard_Zuweisung_Interface_DefID)
            Dim SID = m_AppSpace.SecurityProvider.RKVSecurityProperty.CurrentUser.ID
            DBLayerCPS.CreateCPInstances(m_ds, FixedGUIDs.Standard_Zuweisung_CP_DefID, "", i_drv("UID"), 1, "StandardCP", FixedGUIDs.Standard_Zuweisung_CP_TypeID, SelectedElementHID, New HID(SelectedElementHID).Level + 1, 1, False, SID)
        End If

        Dim Form As FDialog = FDialog.CreateDialog(Of TORRANORElementAssign, TORRANORElementAssignViewModel)("Elemente zuweisen...", m_Container, True)
        CType(CType(Form.UIPart, IUIPart).ViewModel, TORRANORElementAssignViewModel).SelectedElement = m_SelectedElement
        ' Both view models hold the same list view model instance.
        CType(CType(Form.UIPart, IUIPart).ViewModel, TORRANORElementAssignViewModel).ListViewModel = ListViewModel
        Form.ShowDialog()
    End Sub

    Private Function OnCanAssignments(ByVal param As Object) As Boolean
        Return m_SelectedElement IsNot Nothing
    End Function

    Public Property ListViewModel As ElementAssignsListViewModel
        Get
            Return m_ListViewModel
        End Get
        Set(ByVal value As ElementAssignsListViewModel)
            m_ListViewModel = value
            OnPropertyChanged("ListViewModel")
        End Set
    End Property
End Class
