' Dialog part for assigning PIDX elements to the element named by the view model's
' SelectedElementHID, by dragging tree nodes onto a list. The dialog contract maps ViewModel onto
' DataContext, and the view model must be set before Loaded. On Loaded, the element tree gets the
' view model's tree model and the current element is selected in it. DragOver refuses a drag that
' is not a TreeNode array starting with a PIDXNode, or that would link the element to itself or to
' an element already connected through the standard assignment definition. Drop then stores the
' connection with the current user's ID and refreshes the assigned list.
Imports TORTERIO.XMLStructure
Imports TORRANOR.Framework.Core
Imports System.Windows
Imports TORTERIO.Wpf.Controls.VTreeView
Imports TORRANOR.Framework.Core.Domain.CPS
Imports TORRANOR.Framework.Core.ModuleLayers
Imports TORRANOR.Framework.Core.ModuleLayers.CPS

''' <summary>
''' Dialog für die Zuweisung oder Auswahl von TORRANOR-Elementen zu einem Interfaceelement
''' </summary>
Partial Public Class TORRANORElementAssign
    Implements IDialogUIPart

    Private m_ds As TORTERIODataSource


    Public Sub New(ByVal ds As TORTERIODataSource, ByVal appSpace As ApplicationSpace, ByVal Container As Unity.IUnityContainer)

        ' Dieser Aufruf ist erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        m_ds = ds

    End Sub

    Public Event CloseDialog As System.EventHandler Implements IDialogUIPart.CloseDialog

    Public Property CloseOnOK() As Boolean Implements IDialogUIPart.CloseOnOK

    Public Sub DialogClosing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Implements IDialogUIPart.DialogClosing

    End Sub

    Public Property DialogResult() As System.Nullable(Of Boolean) Implements IDialogUIPart.DialogResult

    ''' <summary>
    ''' ViewModel is only another name for DataContext, so setting it rebinds the whole dialog.
    ''' </summary>
    Public Property ViewModel() As Object Implements IDialogUIPart.ViewModel
        Get
            Return Me.DataContext
        End Get
        Set(ByVal value As Object)
            Me.DataContext = value
        End Set
    End Property

    Private Sub TORRANORElementAssign_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' ViewModel must hold a TORRANORElementAssignViewModel before Loaded. Otherwise CType throws.
        Dim model As TORRANORElementAssignViewModel = CType(ViewModel, TORRANORElementAssignViewModel)
        ' Gives the tree the view model's tree model before any node is searched in it.
        trvElements.ViewModel = model.TreeViewModel
        ' Visual Basic treats Nothing as equal to String.Empty, so a missing HID also skips the
        ' search.
        If model.SelectedElementHID <> String.Empty Then
            'Selektiertes Element im PIDX suchen und selektieren 
            model.TreeViewModel.SelectNodeInTree(model.SelectedElementHID)
        End If
    End Sub

    Private Sub lstElements_Drop(ByVal sender As System.Object, ByVal e As System.Windows.DragEventArgs)
        ' Only the first dragged node is used, and it is cast to PIDXNode as DragOver required.
        Dim entry As PIDXNode = CType(CType(e.Data.GetData(GetType(TreeNode())), TreeNode())(0), PIDXNode)
        If entry IsNot Nothing Then
            ' The dragged entry's HID is the target that gets linked to the selected element
            ' below.
            Dim HIDan As String = DBLayerCPS.GetEntryHID(entry.PIDXElement)
            ' The current user's ID is passed with the new connections.
            Dim UserID As Integer = CType(ViewModel, TORRANORElementAssignViewModel).AppSpace.SecurityProvider.RKVSecurityProperty.CurrentUser.ID
            DBLayerCPS.CreateElementAssignConnections(m_ds, HIDan, CType(ViewModel, TORRANORElementAssignViewModel).SelectedElementHID, UserID)
            ' Reloads the assigned elements so the new connection shows in the list.
            CType(ViewModel, TORRANORElementAssignViewModel).UpdateAssignedElements()
        End If
    End Sub

    Private Sub lstElements_DragOver(ByVal sender As Object, ByVal e As System.Windows.DragEventArgs)
        If Not e.Data.GetDataPresent(GetType(TreeNode())) Then
            e.Effects = DragDropEffects.None
        Else
            Dim a As TreeNode() = CType(e.Data.GetData(GetType(TreeNode())), TreeNode())
            ' An empty array, or one whose first node is not a PIDXNode, is refused.
            If a.Length > 0 AndAlso TypeOf a(0) Is PIDXNode Then
                Dim entry As PIDXNode = CType(a(0), PIDXNode)
                Dim source As String = CType(ViewModel, TORRANORElementAssignViewModel).SelectedElementHID()
                ' Refuses a self link, where the selected HID equals the entry's HID, and a link
                ' that already exists through the standard assignment interface definition.
                If source = DBLayerCPS.GetEntryHID(entry.PIDXElement) OrElse DBLayerCPS.AreElementsConnected(m_ds, source, DBLayerCPS.GetEntryHID(entry.PIDXElement), FixedGUIDs.Standard_Zuweisung_Interface_DefID) Then
                    e.Effects = DragDropEffects.None
                End If
            Else
                e.Effects = DragDropEffects.None
            End If
        End If

    End Sub

End Class
