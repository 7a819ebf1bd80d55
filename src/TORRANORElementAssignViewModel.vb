' Hosts the element-assign screen by combining a tree view model, resolved from the container at
' construction, with a list view model, and forwards reload requests to the list. It also finds
' the source IDs lazily: reading SourceCPID or SourceIntID calls LoadSourceIDs while its backing
' field is still empty. LoadSourceIDs looks up the interface instance for the selected element's
' HID, then the CP instance behind it. ListViewModel is not assigned in this class, so it has to
' be set before UpdateAssignedElements is called.
Imports System.ComponentModel
Imports TORTERIO.PlugInLib
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.Events
Imports Microsoft.Practices.Prism.Commands
Imports Microsoft.Practices.Prism.Events
Imports Unity
Imports TORTERIO.XMLStructure
Imports TORRANOR.Framework.Menu
Imports TORRANOR.Framework.Core.ModuleLayers.CPS

Public Class TORRANORElementAssignViewModel
    Inherits ViewModelBase

#Region "Variables"
    Private m_TreeViewModel As TORRANORElementAssignTreeViewModel

    Private m_ListViewModel As ElementAssignsListViewModel

    ''' <summary>
    ''' No code in this class fills this view; the loaded list lives in
    ''' ListViewModel.AssignedElements.
    ''' </summary>
    Private m_AssignedElements As DataView
    Private m_SelectedAssignedElement As DataRowView

    ''' <summary>
    ''' Guid.Empty doubles as "not yet loaded" for both source IDs.
    ''' </summary>
    Private m_SourceCPID As Guid
    Private m_SourceIntID As Guid
#End Region

#Region "Properties"


    Public Property SelectedElement As PIDXEntry
        Get
            Return m_SelectedElement
        End Get
        Set(ByVal value As PIDXEntry)
            m_SelectedElement = value
            OnPropertyChanged("SelectedElement")
        End Set
    End Property

    Public Property TreeViewModel() As TORRANORElementAssignTreeViewModel
        Get
            Return m_TreeViewModel
        End Get
        Set(ByVal value As TORRANORElementAssignTreeViewModel)
            m_TreeViewModel = value
            OnPropertyChanged("TreeViewModel")
        End Set
    End Property

    Public Property ListViewModel() As ElementAssignsListViewModel
        Get
            Return m_ListViewModel
        End Get
        Set(ByVal value As ElementAssignsListViewModel)
            m_ListViewModel = value
            OnPropertyChanged("ListViewModel")
        End Set
    End Property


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
        End Set
    End Property

    ''' <summary>
    ''' Derived the same way as in ElementAssignsListViewModel: a non-empty OriginalHID first, then
    ''' HID as text, then String.Empty.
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

    'Enthält die CPID des Standardarchivs der Quelle (Verursacher)
    Public ReadOnly Property SourceCPID As Guid
        Get
            ' When the lookup finds no row, the field stays empty, so every later read runs the
            ' lookup again.
            If m_SourceCPID = Guid.Empty Then
                'Datenblatt wird von der Quelle angesprungen
                'Quell-ID wird über die Tabelle Verursacher ermittelt 
                LoadSourceIDs()
            End If
            Return m_SourceCPID
        End Get
    End Property

    'Enthält die InterfaceInstanceID der Quelle (Verursacher)
    Public ReadOnly Property SourceIntID As Guid
        Get
            If m_SourceIntID = Guid.Empty Then
                'Datenblatt wird von der Quelle angesprungen
                'Quell-ID wird über die Tabelle Verursacher ermittelt 
                LoadSourceIDs()
            End If
            Return m_SourceIntID
        End Get
    End Property

#End Region

#Region "Constructor"
    Public Sub New(ByVal ds As TORTERIODataSource, _
                      ByVal appSpace As ApplicationSpace, _
                      ByVal Container As IUnityContainer, _
                      ByVal eventAgg As EventAggregator)


        ' The base constructor receives the container, which the Resolve call below needs.
        MyBase.New(eventAgg, appSpace, Container, ds)

        TreeViewModel = m_Container.Resolve(Of TORRANORElementAssignTreeViewModel)()

    End Sub

#End Region

#Region "Private Methods"

    Private Sub LoadSourceIDs()
        ' Keyed on SelectedElementHID, so the result depends on SelectedElement being set before
        ' either source ID property is read.
        Dim vNoteInst As DataRow = DBLayerCPS.SelectInterfaceInstance(m_ds, SelectedElementHID, FixedGUIDs.Standard_Zuweisung_Interface_DefID)
        If vNoteInst IsNot Nothing Then
            'Note-InterfaceinstanceID
            m_SourceIntID = vNoteInst("UID")

            'ID des Standardarchivs der Quelle (Verursacher)
            Dim vCPInst As DataRow = DBLayerCPS.SelectCPInstance(m_ds, m_SourceIntID, 1)
            ' Runs only after m_SourceIntID has been filled from the interface row, and leaves
            ' m_SourceCPID empty when no CP row comes back.
            If vCPInst IsNot Nothing Then m_SourceCPID = vCPInst("CP_UID")
        End If
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Delegates to the list view model; a NullReferenceException follows if ListViewModel is still
    ''' Nothing.
    ''' </summary>
    Public Sub UpdateAssignedElements()
        QueryAssignedElements()
    End Sub


#End Region

    Private Sub QueryAssignedElements()
        ListViewModel.UpdateAssignedElements()
    End Sub


End Class
