' Builds and maintains a cabling tree for a WPF view. The root elements stored in a saved view are
' expanded through their interfaces, connection points and media to the opposite connection points
' and the elements on the far side, using DataElements and DBLayerCPS queries against the shared
' data source. BuildTree drives that walk recursively: CPList remembers, per tree, which
' connection point GUIDs are already shown, and m_PassthroughPort carries a filter from a medium
' to the element it reaches. The Level setter hides or restores whole node kinds through
' ChangeDetailLevel, DisableElement and EnableElement, which re-hang children on their grandparent
' and keep the hidden nodes in m_DisabledChildren. Prism commands disconnect cables, edit media,
' and create and save views; the search text is debounced by a timer and searched on the UI
' thread, and a plan overlay is drawn on the current graphic document by registering ExtDraw.
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.Domain.CPS
Imports TORTERIO
Imports TORTERIO.Wpf.Controls.VTreeView
Imports ISH.ISH2DEngine.ISHDocuments
Imports ISH.ISH2DEngine.ISHGraphObjects
Imports ISH.ISHGeometrics
Imports TORTERIO.XMLStructure
Imports ISH.XMLStructure.XMLDocument
Imports Microsoft.Practices.Prism.Events
Imports Unity
Imports Microsoft.Practices.Prism.Commands
Imports System.ComponentModel
Imports System.Threading
Imports System.Timers
Imports System.Windows
Imports System.Windows.Threading
Imports System.Drawing

''' <summary>
''' TreeData and View have to be assigned from outside before a view is selected or the search timer
''' fires, because BuildTree falls back to the TreeData property and the timer dispatches through
''' m_View.Dispatcher; Views must be loaded before a schema is selected, since the schema setter
''' filters it.
''' </summary>
Public Class VerkabMainViewModel
    Implements INotifyPropertyChanged

#Region "Members"

    ''' <summary>
    ''' Data source handed to every DataElements and DBLayerCPS query in this class.
    ''' </summary>
    Private m_ds As TORTERIODataSource
    Private m_Container As IUnityContainer
    Private m_AppSpace As ApplicationSpace
    Private m_EventAggregator As IEventAggregator
    Private m_Id As String
    Private m_View As VerkabMain
    ''' <summary>
    ''' Debounce timer for the search box: 500 ms, made one-shot in the constructor and restarted on
    ''' each change of SuchText, so the search runs once typing pauses for half a second.
    ''' </summary>
    Private WithEvents m_SearchTimer As New Timers.Timer(500)

    ''' <summary>
    ''' Application-wide command that selects an entry in the object tree; the SelectedElement
    ''' setter executes it with SelectInTreeCommandParameter when SyncWithObjectTree is set.
    ''' </summary>
    Private m_SelectInTreeCommand As UICommand
    Private m_SelectInTreeParameter As SingleEntryCommandParameter
    Private m_SelectedElement As ElementNode
    Private m_SyncWithObjectTree As Boolean = True
    ''' <summary>
    ''' IDs of element nodes placed in the tree: BuildCompleteTree adds each root, BuildTree adds
    ''' each element it reaches once, and OnRemoveElement takes a root out again.
    ''' </summary>
    Private m_ElementHIDList As New List(Of String)
    ''' <summary>
    ''' Per tree, the GUIDs of connection points already shown or already reached as the far end of
    ''' a medium. The element case of BuildTree skips points in this list, so an element reached
    ''' across a cable does not list again the point it was reached through; the disconnect handlers
    ''' remove GUIDs so freed points reappear on rebuild.
    ''' </summary>
    Private m_CPList As New Dictionary(Of TreeData, List(Of Guid))
    ''' <summary>
    ''' Current detail level as the integer value of DetailLevel; ClearData resets it to 0.
    ''' </summary>
    Private m_Level As Integer = 0
    Private m_TreeData As TreeData
    ''' <summary>
    ''' All schemata and all views; Views is narrowed by RowFilter to the selected schema.
    ''' </summary>
    Private m_Schemata As DataView
    Private m_SelectedSchema As DataRowView
    Private m_Views As DataView
    Private m_SelectedView As DataRowView
    Private m_ShowPassthrough As Boolean

    Private m_CommandExpand As DelegateCommand(Of Object)
    Private m_CommandNewView As DelegateCommand(Of Object)
    Private m_CommandSaveView As DelegateCommand(Of Object)
    Private m_CommandDisconnect As DelegateCommand(Of Object)
    Private m_CommandDisconnectSingle As DelegateCommand(Of Object)
    Private m_CommandEditMedium As DelegateCommand(Of Object)
    Private m_CommandRemoveElement As DelegateCommand(Of Object)
    Private m_CommandDrawPlan As DelegateCommand(Of Object)
    Private m_CommandShowGrafik As DelegateCommand(Of Object)
    Private m_SuchText As String
    ''' <summary>
    ''' Element nesting depth during BuildTree: raised on entering the element case, lowered at
    ''' ElementDone, and compared with ElementDepthLimit to stop attaching interfaces and following
    ''' cables.
    ''' </summary>
    Private m_ActualElementDepth As Integer = 0
    ''' <summary>
    ''' Row of a far-end connection point whose HID ends in _A or _B, set by the medium case just
    ''' before recursing into that point. While it is set, the element case shows only points with
    ''' the same INT_INS_UID and Portnummer; each BuildTree call clears it on its way out.
    ''' </summary>
    Private m_PassthroughPort As DataRow = Nothing
    ''' <summary>
    ''' Nodes hidden by DisableElement. They keep their own Children lists, which EnableElement uses
    ''' to undo the re-hanging, and ChangeDetailLevel revisits them when the level goes down.
    ''' </summary>
    Private m_DisabledChildren As New List(Of ElementNode)
    ''' <summary>
    ''' Guard set while ChangeDetailLevel walks m_DisabledChildren, so the nested calls made for
    ''' those nodes neither walk the list again nor descend into children.
    ''' </summary>
    Private m_IsInDisChild As Boolean = False
    ''' <summary>
    ''' Set by SearchTree on the first match so the remaining loops stop.
    ''' </summary>
    Private m_ElementFound As Boolean = False
    ''' <summary>
    ''' Element whose cabling plan is drawn on the graphic; Nothing means no plan. OnDrawPlan
    ''' toggles it.
    ''' </summary>
    Private m_RootElementForDrawing As ElementNode
    ''' <summary>
    ''' Pen widths for element frames and for connection lines in the overlay.
    ''' </summary>
    Private m_Rahmendicke As Single = 4
    Private m_Liniendicke As Single = 3

#End Region
#Region "Structures"

    ''' <summary>
    ''' Axis-aligned box of a drawn element as produced by GetElementPosition: Top holds the largest
    ''' Y and Bottom the smallest, so Height = Top - Bottom and Width = Right - Left are never
    ''' negative.
    ''' </summary>
    Private Structure ElementPosition
        Public Property Left As Double
        Public Property Right As Double
        Public Property Top As Double
        Public Property Bottom As Double
        Public Property Height As Double
        Public Property Width As Double

        Public Sub New(Left As Double, Right As Double, Top As Double, Bottom As Double, Height As Double, Width As Double)
            Me.Left = Left
            Me.Right = Right
            Me.Top = Top
            Me.Bottom = Bottom
            Me.Height = Height
            Me.Width = Width
        End Sub
    End Structure

#End Region
#Region "Properties"

    Public Property View As VerkabMain
        Get
            Return m_View
        End Get
        Set(value As VerkabMain)
            m_View = value
        End Set
    End Property

    Public ReadOnly Property SelectInTreeCommand As UICommand
        Get
            Return m_SelectInTreeCommand
        End Get
    End Property

    Public Property SelectInTreeCommandParameter As SingleEntryCommandParameter
        Get
            Return m_SelectInTreeParameter
        End Get
        Set(value As SingleEntryCommandParameter)
            m_SelectInTreeParameter = value
            OnPropertyChanged("SelectInTreeCommandParameter")
        End Set
    End Property

    ''' <summary>
    ''' Das aktuell ausgewählte Element in der UI
    ''' </summary>

    Public Property SelectedElement As ElementNode
        Get
            Return m_SelectedElement
        End Get
        Set(value As ElementNode)
            ' Order matters: the field is stored first because the CanExecute checks of the five
            ' commands read SelectedElement, object-tree sync runs next, and PropertyChanged is
            ' raised last even when the lookup failed and was reported.
            m_SelectedElement = value

            CommandDisconnect.RaiseCanExecuteChanged()
            CommandDisconnectSingle.RaiseCanExecuteChanged()
            CommandEditMedium.RaiseCanExecuteChanged()
            CommandRemoveElement.RaiseCanExecuteChanged()
            CommandDrawPlan.RaiseCanExecuteChanged()

            Try
                ' Only element nodes carry an HID as ID; interface, point and medium nodes use
                ' instance GUIDs, so they are not sent to the object tree.
                If value IsNot Nothing AndAlso value.ElementType = ElementType.Element Then
                    Dim Entry As PIDXEntry = DataElements.SelectElement(m_ds, New HID(value.ID), "")

                    SelectInTreeCommandParameter = New SingleEntryCommandParameter(Entry.HID, Entry.GUID, Entry)
                    ' With sync off the parameter is still updated; only the command is not
                    ' executed.
                    If SyncWithObjectTree Then
                        SelectInTreeCommand.Execute(SelectInTreeCommandParameter)
                    End If
                End If
            Catch ex As System.Exception
                LogHandler.ShowError(GetType(VerkabMainViewModel), "Fehler beim Ermitteln des Eintrags.", ex)
            End Try


            OnPropertyChanged("SelectedElement")
        End Set
    End Property

    Public Property SyncWithObjectTree As Boolean
        Get
            Return m_SyncWithObjectTree
        End Get
        Set(value As Boolean)
            m_SyncWithObjectTree = value
        End Set
    End Property

    Public Property ElementHIDList As List(Of String)
        Get
            Return m_ElementHIDList
        End Get
        Set(value As List(Of String))
            m_ElementHIDList = value
            OnPropertyChanged("ElementHIDList")
        End Set
    End Property

    Public Property CPList As Dictionary(Of TreeData, List(Of Guid))
        Get
            Return m_CPList
        End Get
        Set(value As Dictionary(Of TreeData, List(Of Guid)))
            m_CPList = value
            OnPropertyChanged("CPList")
        End Set
    End Property

    Public Property Level As Integer
        Get
            Return m_Level
        End Get
        Set(value As Integer)
            ' Only a real change walks the trees, while PropertyChanged for Level and LevelText is
            ' raised either way. m_Level is set before the walk so the Level getter already
            ' returns the new value while ChangeDetailLevel runs.
            If m_Level <> value Then
                Dim oldLevel As Integer = m_Level
                Dim newLevel As Integer = value
                m_Level = value
                ' Every tree registered in CPList is processed, not only the current TreeData.
                ' Only items with Level 0, the roots, start ChangeDetailLevel, which descends from
                ' there; the loop runs from the end so an item leaving Items during the pass does
                ' not shift the items still ahead, and UpdateChildren then refreshes the root.
                For Each Key As TreeData In m_CPList.Keys
                    If Key.Items.Count > 0 Then
                        For i = Key.Items.Count - 1 To 0 Step -1
                            If CType(Key.Items(i), ElementNode).Level = 0 Then
                                ChangeDetailLevel(oldLevel, newLevel, CType(Key.Items(i), ElementNode))

                                Key.UpdateChildren(Key.Items(i))
                            End If
                        Next
                    End If
                Next
                m_Level = value
            End If
            OnPropertyChanged("Level")
            OnPropertyChanged("LevelText")
        End Set
    End Property


    Public ReadOnly Property LevelText As String
        Get
            ' Shows the enum name of the level with underscores turned into spaces, e.g.
            ' Ohne_Medien becomes "Ohne Medien".
            Return CType(m_Level, DetailLevel).ToString().Replace("_", " ")
        End Get
    End Property

    Public Property TreeData As TreeData
        Get
            Return m_TreeData
        End Get
        Set(value As TreeData)
            m_TreeData = value
            OnPropertyChanged("TreeData")
        End Set
    End Property

    Public Property Schemata As DataView
        Get
            Return m_Schemata
        End Get
        Set(value As DataView)
            m_Schemata = value
            OnPropertyChanged("Schemata")
        End Set
    End Property

    Public Property SelectedSchema As DataRowView
        Get
            Return m_SelectedSchema
        End Get
        Set(value As DataRowView)
            m_SelectedSchema = value
            ' Limits Views to the views of this schema, e.g. UID X gives the filter
            ' Schema_UID='X'. Views has to be loaded first, which LoadSchemata ensures by
            ' assigning it before selecting a schema.
            Views.RowFilter = "Schema_UID='" & m_SelectedSchema("UID").ToString & "'"

            CommandNewView.RaiseCanExecuteChanged()
            OnPropertyChanged("SelectedSchema")
        End Set
    End Property

    Public Property Views As DataView
        Get
            Return m_Views
        End Get
        Set(value As DataView)
            m_Views = value
            OnPropertyChanged("Views")
        End Set
    End Property

    Public Property SelectedView As DataRowView
        Get
            Return m_SelectedView
        End Get
        Set(value As DataRowView)
            m_SelectedView = value
            ' The old tree, HID list and detail level are cleared before the new view's roots are
            ' built, so nothing of the previous view remains; setting Nothing leaves the tree
            ' empty.
            ClearData()
            If m_SelectedView IsNot Nothing Then
                ' RootElementID holds root HIDs separated by ';', as written by OnSaveView with a
                ' trailing ';'. For "A;B;" the split yields A, B and an empty part, which is
                ' skipped.
                For Each ID As String In m_SelectedView.Item("RootElementID").ToString().Split(";"c)
                    If ID <> String.Empty Then
                        Dim PIDXEntry As PIDXEntry = DataElements.SelectElement(m_ds, New HID(ID), "")
                        ' A root that no longer resolves is reported and skipped; the remaining
                        ' roots are still built.
                        If PIDXEntry Is Nothing Then
                            LogHandler.ShowError(GetType(VerkabMainViewModel), "Das Grundelement der Ansicht wurde nicht gefunden.", Nothing)
                        Else
                            Dim Row As DataRow
                            Dim Element As ElementNode


                            Row = DataElements.SelectFullElement(m_ds, PIDXEntry)

                            ' NAME_EXPR, when the full element row has that column, is used as
                            ' display name in place of the entry's plain name; the same rule is
                            ' applied wherever element nodes are created.
                            If Row.Table.Columns.Contains("NAME_EXPR") Then
                                Element = New ElementNode(PIDXEntry.HID, CStr(Row.Item("NAME_EXPR")), ElementType.Element, Nothing, PIDXEntry.TypeId, m_AppSpace, m_ds)
                            Else
                                Element = New ElementNode(PIDXEntry.HID, PIDXEntry.Name, ElementType.Element, Nothing, PIDXEntry.TypeId, m_AppSpace, m_ds)
                            End If
                            BuildCompleteTree(Element)
                        End If
                    End If
                Next
            End If
            CommandSaveView.RaiseCanExecuteChanged()
            OnPropertyChanged("SelectedView")
        End Set
    End Property

    Public Property ShowPassthrough As Boolean
        Get
            Return m_ShowPassthrough
        End Get
        Set(value As Boolean)
            m_ShowPassthrough = value
            OnPropertyChanged("ShowPassthrough")
        End Set
    End Property

    Public ReadOnly Property CommandExpand As DelegateCommand(Of Object)
        Get
            Return m_CommandExpand
        End Get
    End Property

    Public ReadOnly Property CommandNewView As DelegateCommand(Of Object)
        Get
            Return m_CommandNewView
        End Get
    End Property

    Public ReadOnly Property CommandSaveView As DelegateCommand(Of Object)
        Get
            Return m_CommandSaveView
        End Get
    End Property

    Public ReadOnly Property CommandDisconnect As DelegateCommand(Of Object)
        Get
            Return m_CommandDisconnect
        End Get
    End Property

    Public ReadOnly Property CommandDisconnectSingle As DelegateCommand(Of Object)
        Get
            Return m_CommandDisconnectSingle
        End Get
    End Property

    Public ReadOnly Property CommandEditMedium As DelegateCommand(Of Object)
        Get
            Return m_CommandEditMedium
        End Get
    End Property

    Public ReadOnly Property CommandRemoveElement As DelegateCommand(Of Object)
        Get
            Return m_CommandRemoveElement
        End Get
    End Property

    Public ReadOnly Property CommandDrawPlan As DelegateCommand(Of Object)
        Get
            Return m_CommandDrawPlan
        End Get
    End Property

    Public ReadOnly Property CommandShowGrafik As DelegateCommand(Of Object)
        Get
            Return m_CommandShowGrafik
        End Get
    End Property

    Public Property SuchText As String
        Get
            Return m_SuchText
        End Get
        Set(value As String)
            m_SuchText = value
            RestartSearchTimer()
            OnPropertyChanged("SuchText")
        End Set
    End Property

#End Region
#Region "Constructor"

    Public Sub New(eventaggregator As IEventAggregator, appSpace As ApplicationSpace, container As IUnityContainer, ds As TORTERIODataSource)
        m_Id = Guid.NewGuid.ToString
        m_ds = ds
        m_Container = container
        m_AppSpace = appSpace
        m_EventAggregator = eventaggregator

        ' The shared command is both executed by the SelectedElement setter and given a local
        ' DelegateCommand through RegisterCommand; OnSelectInTree and OnCanSelectInTree behind it
        ' take no action and always allow execution.
        m_SelectInTreeCommand = appSpace.GetCommand("TORRANOR_SelectInObjectTree")
        Dim command As New DelegateCommand(Of Object)(AddressOf OnSelectInTree, AddressOf OnCanSelectInTree)
        m_AppSpace.GetCommand("TORRANOR_SelectInObjectTree").RegisterCommand(command)

        m_CommandExpand = New DelegateCommand(Of Object)(AddressOf OnExpand)
        m_CommandNewView = New DelegateCommand(Of Object)(AddressOf OnNewView, AddressOf OnCanNewView)
        m_CommandSaveView = New DelegateCommand(Of Object)(AddressOf OnSaveView, AddressOf OnCanSaveView)
        m_CommandDisconnect = New DelegateCommand(Of Object)(AddressOf OnDisconnect, AddressOf OnCanDisconnect)
        m_CommandDisconnectSingle = New DelegateCommand(Of Object)(AddressOf OnDisconnectSingle, AddressOf OnCanDisconnectSingle)
        m_CommandEditMedium = New DelegateCommand(Of Object)(AddressOf OnEditMedium, AddressOf OnCanEditMedium)
        m_CommandRemoveElement = New DelegateCommand(Of Object)(AddressOf OnRemoveElement, AddressOf OnCanRemoveElement)
        m_CommandDrawPlan = New DelegateCommand(Of Object)(AddressOf OnDrawPlan, AddressOf OnCanDrawPlan)
        m_CommandShowGrafik = New DelegateCommand(Of Object)(AddressOf OnShowGrafik, AddressOf OnCanShowGrafik)

        ' The second argument keeps this subscriber alive in Prism's aggregator, so
        ' OnXmlDocChanged keeps re-attaching the plan overlay when the graphic document changes.
        m_EventAggregator.GetEvent(Of Events.XmlDocChangedEvent)().Subscribe(AddressOf OnXmlDocChanged, True)

        ' One-shot: after a pause the search runs once instead of every 500 ms.
        m_SearchTimer.AutoReset = False
    End Sub

#End Region

    Public Sub LoadSchemata()
        ' Views is assigned before the first schema is selected because the SelectedSchema setter
        ' filters Views; with no schemata nothing is selected and the view list stays unfiltered.
        Schemata = ModuleLayers.CPS.DBLayerCPS.SelectSchemata(m_ds).DefaultView
        Views = ModuleLayers.CPS.DBLayerCPS.SelectView(m_ds).DefaultView
        If Schemata IsNot Nothing AndAlso Schemata.Count > 0 Then
            SelectedSchema = Schemata(0)
        End If

    End Sub

#Region "Tree Methods"

    Public Sub BuildCompleteTree(RootElement As ElementNode)
        ' Starts a tree for one root: the root goes into the tree and the HID list, the current
        ' tree's point list is created if missing and emptied, then BuildTree expands the root.
        ' Because the list is emptied per root, points shown under an earlier root can appear
        ' again under this one; errors are logged, not shown, leaving a partly built tree.
        Try
            TreeData.AddRootItem(RootElement)
            ElementHIDList.Add(RootElement.ID)

            If Not CPList.ContainsKey(TreeData) Then
                CPList.Add(TreeData, New List(Of Guid))
            End If
            CPList(TreeData).Clear()
            BuildTree(RootElement)
        Catch ex As Exception
            LogHandler.LogError(GetType(VerkabMainViewModel), ex.ToString, ex)
        End Try
    End Sub

    Public Sub BuildChildrenTree(Element As ElementNode)
        ' Rebuilds the subtree under a node already in the tree, with default options; the
        ' disconnect handlers use it after removing connections.
        BuildTree(Element)
    End Sub

    Public Sub BuildTree(Element As ElementNode, Optional CPSelect As Boolean = False, Optional TreeData As TreeData = Nothing, Optional ElementDepthLimit As Integer = 0)
        ' Recursive walk that fills the children of Element by its kind: an element lists its
        ' interfaces and their points, a point lists its media or, coming from a medium, the far
        ' interfaces, a medium lists its far points, and an interface reached over a cable lists
        ' its owning element. With CPSelect set, every point is listed without CPList, far points
        ' are not followed, a medium stays only if a far point is further occupied, and the detail
        ' level is not applied. ElementDepthLimit 0 means no limit.
        If TreeData Is Nothing Then
            ' The parameter shadows the property, hence Me.TreeData.
            TreeData = Me.TreeData
        End If

        If Not CPList.ContainsKey(TreeData) Then
            CPList.Add(TreeData, New List(Of Guid))
        End If

        ' Old children are dropped first, so calling this again on a node in the tree replaces its
        ' subtree instead of adding duplicates.
        Element.ClearChildren()
        Select Case Element.ElementType
            Case ElementType.Element
                m_ActualElementDepth += 1
                If Not ElementHIDList.Contains(Element.ID) Then
                    ElementHIDList.Add(Element.ID)
                End If
                ' A switch that is a root, or that does not hang under a SwitchModul48 or
                ' SwitchModul24 element, is expanded through the element hierarchy: its child
                ' elements are listed and built recursively, and its own interfaces are not shown.
                If Element.TypeUID = FixedGUIDs.IT_SwitchTypeID Then
                    ' Wenn das Element vom Typ Switch ist und direkt unter allen anderen Elementen 
                    ' (und nicht unter einem SwitchModul48 bzw SwitchModul24) aufgehängt ist, würde er bisher 
                    ' samt allen seiner Kinder und Unterkinder angezeigt werden.
                    ' Das soll aber unterbleiben

                    If Element.Parent.Count = 0 OrElse Element.Parent.Peek Is Nothing OrElse (Element.Parent.Peek.TypeUID <> FixedGUIDs.IT_SwitchModul48TypeID AndAlso Element.Parent.Peek.TypeUID <> FixedGUIDs.IT_SwitchModul24TypeID) Then

                        Dim PIDXEntry As PIDXEntry = DataElements.SelectElement(m_ds, New HID(Element.ID), "")

                        ' The filter drops any row carrying the switch's own HID, so the switch
                        ' does not appear as its own child.
                        Dim ChildRows As DataRow() = DataElements.SelectElementsByParent(m_ds, m_AppSpace, String.Empty, False, PIDXEntry).Select("HID <> '" & PIDXEntry.HID.ToString & "'")
                        Dim ChildElement As ElementNode

                        For Each Row As DataRow In ChildRows
                            If Row.Table.Columns.Contains("NAME_EXPR") Then
                                ChildElement = New ElementNode(CStr(Row.Item("HID")), CStr(Row.Item("NAME_EXPR")), ElementType.Element, Element, CType(Row.Item("TYPE_UID"), Guid), m_AppSpace, m_ds)
                            Else
                                ' Without NAME_EXPR the plain Name column is used; the values are
                                ' passed as late-bound objects.
                                ChildElement = New ElementNode(Row.Item("HID"), Row.Item("Name"), ElementType.Element, Element, Row.Item("TYPE_UID"), m_AppSpace, m_ds)
                            End If

                            Element.AddChild(ChildElement)
                            BuildTree(ChildElement, CPSelect, TreeData, ElementDepthLimit)
                        Next

                        GoTo ElementDone
                    End If
                End If

                ' A SwitchModul48 or SwitchModul24 element whose display parent is not a switch
                ' gets the switch one HID level above it hung under it as a child, and its own
                ' interfaces are skipped. That switch is then built with the module as parent, so
                ' it falls through to the interface listing below instead of the hierarchy branch
                ' above; if the HID parent is not a switch, the module stays without children.
                If Element.TypeUID = FixedGUIDs.IT_SwitchModul48TypeID OrElse Element.TypeUID = FixedGUIDs.IT_SwitchModul24TypeID Then
                    If Element.Parent.Count > 0 AndAlso Element.Parent.Peek IsNot Nothing AndAlso Element.Parent.Peek.TypeUID <> FixedGUIDs.IT_SwitchTypeID Then
                        ' SwitchModule müssen in den übergeordneten Switch eingehängt werden

                        Dim SwitchPIDXEntry As PIDXEntry = DataElements.SelectElement(m_ds, New HID(Element.ID).Parent, "")
                        If SwitchPIDXEntry.TypeId <> FixedGUIDs.IT_SwitchTypeID Then
                            GoTo ElementDone
                        End If

                        Dim ParentElement As New ElementNode(SwitchPIDXEntry.HID.ToString, SwitchPIDXEntry.Name, ElementType.Element, Element, FixedGUIDs.IT_SwitchTypeID, m_AppSpace, m_ds)

                        Element.AddChild(ParentElement)
                        BuildTree(ParentElement, CPSelect, TreeData, ElementDepthLimit)

                        GoTo ElementDone
                    End If
                End If

                ' Normal element case: each interface instance becomes an Interface node keyed by
                ' its UID, and its connection points are gathered in ChildCPs to be followed once
                ' all interfaces are attached.
                Dim Rows As DataTable = ModuleLayers.CPS.DBLayerCPS.SelectInterfaceInstances(m_ds, Element.ID)
                Dim ChildCPs As New List(Of ElementNode)

                For Each Row As DataRow In Rows.Rows
                    Dim ChildElement As New ElementNode(Row.Item("UID").ToString, Row.Item("Name"), ElementType.Interface, Element, Guid.Empty, m_AppSpace, m_ds)

                    Dim ChildRows As DataTable = ModuleLayers.CPS.DBLayerCPS.SelectCPInstances(m_ds, New Guid(ChildElement.ID))
                    For Each ChildRow As DataRow In ChildRows.Rows
                        ' In select mode every point is listed; CPList is neither read nor
                        ' extended.
                        If CPSelect Then
                            Dim CP As New ElementNode(ChildRow.Item("CP_UID").ToString, ChildRow.Item("Name"), ElementType.ConnectionPoint, ChildElement, Guid.Empty, m_AppSpace, m_ds)
                            ChildCPs.Add(CP)
                            ChildElement.AddChild(CP)
                        Else
                            ' Die Durchschalteports sollen nicht angezeigt werden
                            If Not CPList(TreeData).Contains(ChildRow.Item("CP_UID")) Then
                                ' Wenn der aktuelle Port ein Durchschaltport ist, dann nur den angezeigten 
                                ' gegenüberliegenden Port anzeigen
                                If m_PassthroughPort Is Nothing OrElse (m_PassthroughPort.Item("INT_INS_UID") = ChildRow.Item("INT_INS_UID") AndAlso m_PassthroughPort.Item("Portnummer") = ChildRow("Portnummer")) Then
                                    ' A point reaching this line passed both filters: not yet
                                    ' listed for this tree and, when a passthrough row is pending,
                                    ' equal to it in INT_INS_UID and Portnummer. Recording it
                                    ' keeps a later element case in this tree from listing it
                                    ' again.
                                    CPList(TreeData).Add(ChildRow.Item("CP_UID"))

                                    Dim CP As New ElementNode(ChildRow.Item("CP_UID").ToString, ChildRow.Item("Name"), ElementType.ConnectionPoint, ChildElement, Guid.Empty, m_AppSpace, m_ds)
                                    ChildCPs.Add(CP)
                                    ChildElement.AddChild(CP)
                                End If
                            End If
                        End If
                    Next

                    ' With a depth limit, interfaces of elements at or beyond the limit are not
                    ' attached, e.g. with limit 2 the root at depth 1 gets its interfaces and an
                    ' element at depth 2 does not. An interface left without points by the filters
                    ' above is attached and detached at once, so only interfaces with at least one
                    ' shown point remain.
                    If ElementDepthLimit = 0 OrElse m_ActualElementDepth < ElementDepthLimit Then
                        Element.AddChild(ChildElement)
                        If Not ChildElement.HasChildren Then
                            ChildElement.Parent.Peek.RemoveChild(ChildElement)
                        End If
                    End If
                Next

                If ElementDepthLimit = 0 OrElse m_ActualElementDepth < ElementDepthLimit Then
                    ' The cables of the collected connection points are followed only after all
                    ' interfaces of this element are attached.
                    For Each CP As ElementNode In ChildCPs
                        ' This order also matters for the passthrough filter: each nested
                        ' BuildTree clears m_PassthroughPort on its way out, so following a point
                        ' before the later interfaces were read would drop the filter for them.
                        BuildTree(CP, CPSelect, TreeData, ElementDepthLimit)
                    Next
                End If

ElementDone:
                ' Every path of the element case, including the GoTo exits, passes here, keeping
                ' the depth counter balanced.
                m_ActualElementDepth -= 1
            Case ElementType.Interface
                ' Interfaces under an element were already filled by the element case, which does
                ' not recurse into them; only an interface reached from a far point looks up the
                ' element that owns it and continues the walk there.
                If Element.Parent.Peek.ElementType <> ElementType.Element Then
                    If Element.Parent.Peek.ElementType = ElementType.ConnectionPoint Then
                        Dim Row As DataRow = ModuleLayers.CPS.DBLayerCPS.SelectElement(m_ds, New Guid(Element.ID))
                        If Row IsNot Nothing Then
                            ' A PIDXEntry is assembled from the CPS row only to fetch the full
                            ' element row, whose NAME_EXPR column gives the display name when
                            ' present.
                            Dim FullRow As DataRow = DataElements.SelectFullElement(m_ds, New PIDXEntry(Row.Item("UID").ToString, Row.Item("HID"), CInt(Row.Item("HID_TYPEID")), CType(Row.Item("TYPE_UID"), Guid), CStr(Row.Item("NAME")), String.Empty, CInt(Row.Item("CHILDS")), PIDXEntryState.Displayed, 0, Nothing))
                            Dim ChildElement As ElementNode

                            If FullRow.Table.Columns.Contains("NAME_EXPR") Then
                                ChildElement = New ElementNode(Row.Item("HID"), CStr(FullRow.Item("NAME_EXPR")), ElementType.Element, Element, CType(Row.Item("TYPE_UID"), Guid), m_AppSpace, m_ds)
                            Else
                                ChildElement = New ElementNode(Row.Item("HID"), Row.Item("Name"), ElementType.Element, Element, CType(Row.Item("TYPE_UID"), Guid), m_AppSpace, m_ds)
                            End If

                            Element.AddChild(ChildElement)
                            BuildTree(ChildElement, CPSelect, TreeData, ElementDepthLimit)
                        End If

                    End If

                End If
                ' Hiding happens at the end of each case, after the subtree was built, so
                ' Parent.Peek still returns the real parent while the queries below ran;
                ' DisableElement then lifts the children to the grandparent.
                If Level >= DetailLevel.Ohne_Schnittstellen AndAlso Not CPSelect Then
                    DisableElement(Element)
                End If
            Case ElementType.ConnectionPoint
                ' Coming from an interface, or from an element whose interface is hidden, the
                ' point lists its media in the selected schema; coming from a medium, it is the
                ' far end and lists the interface instances it belongs to.
                If Element.Parent.Peek.ElementType = ElementType.Interface OrElse Element.Parent.Peek.ElementType = ElementType.Element Then
                    Dim Rows As DataTable = ModuleLayers.CPS.DBLayerCPS.SelectMediumInstance(m_ds, New Guid(Element.ID), CType(SelectedSchema.Item("UID"), Guid))
                    If Rows.Rows.Count > 0 Then
                        For Each Row As DataRow In Rows.Rows
                            Dim ChildElement As New ElementNode(Row.Item("UID").ToString, Row.Item("Name"), ElementType.Medium, Element, Guid.Empty, m_AppSpace, m_ds)
                            Element.AddChild(ChildElement)
                            BuildTree(ChildElement, CPSelect, TreeData, ElementDepthLimit)
                        Next
                    End If
                ElseIf Element.Parent.Peek.ElementType = ElementType.Medium Then
                    Dim Rows As DataTable = ModuleLayers.CPS.DBLayerCPS.SelectInterfaceInstancesFromCP(m_ds, New Guid(Element.ID))
                    For Each Row As DataRow In Rows.Rows
                        Dim ChildElement As New ElementNode(Row.Item("UID").ToString, Row.Item("Name"), ElementType.Interface, Element, Guid.Empty, m_AppSpace, m_ds)
                        Element.AddChild(ChildElement)
                        BuildTree(ChildElement, CPSelect, TreeData, ElementDepthLimit)
                    Next

                End If
                If Level >= DetailLevel.Ohne_Verbindungspunkte AndAlso Not CPSelect Then
                    DisableElement(Element)
                End If
            Case ElementType.Medium
                ' The medium's GUID, the point it was reached from (Parent.Peek) and the selected
                ' schema together select the opposite points.
                Dim Rows As DataTable = ModuleLayers.CPS.DBLayerCPS.SelectOppositeCPInstance(m_ds, New Guid(Element.ID), New Guid(Element.Parent.Peek.ID), SelectedSchema.Item("UID"))
                If Rows.Rows.Count > 0 Then
                    Dim CPLast As Boolean = True
                    For Each Row As DataRow In Rows.Rows
                        If Not CPSelect Then
                            ' Far points are recorded so the element on the far side does not list
                            ' the point the cable arrives at a second time.
                            If Not CPList(TreeData).Contains(Row.Item("CP_UID")) Then
                                CPList(TreeData).Add(Row.Item("CP_UID"))
                            End If
                        End If
                        Dim ChildElement As New ElementNode(Row.Item("CP_UID").ToString(), Row.Item("Name").ToString(), ElementType.ConnectionPoint, Element, Guid.Empty, m_AppSpace, m_ds)
                        Element.AddChild(ChildElement)

                        If CPSelect Then
                            ' Wenn der nächste Punkt belegt ist (as2_sys), dann zählt dieser Punkt nicht als letzer Punkt
                            If ModuleLayers.CPS.DBLayerCPS.SelectCPLast(m_ds, Row.Item("CP_UID")) > 0 Then
                                CPLast = False
                            End If
                        Else
                            ' A far point whose HID ends in _A or _B marks a passthrough port: its
                            ' row is kept so the far element shows only the matching port, and any
                            ' other point clears it. E.g. a HID ending in _A sets the filter, one
                            ' ending in _C does not.
                            If Row.Item("HID").ToString.EndsWith("_A") OrElse Row.Item("HID").ToString.EndsWith("_B") Then
                                m_PassthroughPort = Row
                            Else
                                m_PassthroughPort = Nothing
                            End If
                            BuildTree(ChildElement, CPSelect, TreeData, ElementDepthLimit)
                        End If
                    Next
                    ' In select mode a medium whose far points are all unoccupied is removed from
                    ' its point, so only media leading further remain.
                    If CPSelect Then
                        If CPLast Then
                            Element.Parent.Peek.RemoveChild(Element)
                        End If
                    End If
                End If

                If Level >= DetailLevel.Ohne_Medien AndAlso Not CPSelect Then
                    DisableElement(Element)
                End If
        End Select
        ' Cleared at the end of every call, so a passthrough row set for one far point does not
        ' carry over to siblings handled later.
        m_PassthroughPort = Nothing
    End Sub

    Public Sub ClearData()
        ' ClearAll runs before Level is reset, and setting Level to 0 runs the Level setter, which
        ' walks the registered trees only when the level was not already 0.
        If TreeData IsNot Nothing Then
            TreeData.ClearAll()
        End If
        If ElementHIDList IsNot Nothing Then
            ElementHIDList.Clear()
        End If
        Level = 0
    End Sub

    Public Sub DisableAllStandard(TreeData As TreeData, Element As ElementNode)
        ' Hides every node whose lowercased name contains "standard", starting either from all
        ' items of a tree (Element Nothing) or from one node. Children are visited depth-first
        ' before the match test, and matches are collected and hidden after the loop, because
        ' DisableElement changes the Children of the node being enumerated.
        If TreeData IsNot Nothing Then
            For Each Child As ElementNode In TreeData.Items
                DisableAllStandard(Nothing, Child)
            Next
        End If
        If Element IsNot Nothing Then
            Dim TempElementList As New List(Of ElementNode)

            For Each Child As ElementNode In Element.Children
                DisableAllStandard(Nothing, Child)
                If Child.Name.ToLower Like "*standard*" Then
                    TempElementList.Add(Child)
                End If
            Next

            For Each Child As ElementNode In TempElementList
                DisableElement(Child)
            Next
        End If
    End Sub

    Public Sub DisableAllInterfaces(TreeData As TreeData, Element As ElementNode)
        ' Same walk as DisableAllStandard, hiding interface nodes, which lifts their points
        ' directly under the node above them.
        If TreeData IsNot Nothing Then
            For Each Child As ElementNode In TreeData.Items
                DisableAllInterfaces(Nothing, Child)
            Next
        End If
        If Element IsNot Nothing Then
            Dim TempElementList As New List(Of ElementNode)

            For Each Child As ElementNode In Element.Children
                DisableAllInterfaces(Nothing, Child)
                If Child.ElementType = ElementType.Interface Then
                    TempElementList.Add(Child)
                End If
            Next

            For Each Child As ElementNode In TempElementList
                DisableElement(Child)
            Next
        End If
    End Sub

    Private Sub DisableElement(Element As ElementNode)
        ' Hides a node by taking it out of its display parent and hanging each of its children on
        ' that parent instead, with the parent pushed on the child's Parent stack so Peek returns
        ' it from now on. E.g. element E, interface I, point C: after hiding I, C sits under E and
        ' C.Parent.Peek is E. A node already in the list is left alone.
        If Not m_DisabledChildren.Contains(Element) Then
            Element.Parent.Peek.RemoveChild(Element)
            m_DisabledChildren.Add(Element)
            If Element.HasChildren Then
                For Each Child As ElementNode In Element.Children
                    Element.Parent.Peek.AddChild(Child)
                    Child.Parent.Push(Element.Parent.Peek)
                Next
            End If
        End If
    End Sub

    Private Sub EnableElement(Element As ElementNode)
        ' Reverses DisableElement: the node goes back under its display parent, still on top of
        ' its own Parent stack, and each child is removed, together with its own children, from
        ' the node it was lifted to before its stack is popped so Peek returns this node again.
        ' The removals must precede Pop because they go through the lifted-to parent.
        m_DisabledChildren.Remove(Element)
        Element.Parent.Peek.AddChild(Element)

        ' Wenn Element Kinder hat, dann aus dem Baum entfernen um alle Elemente wieder einfügen zu können
        If Element.HasChildren Then
            For Each Child As ElementNode In Element.Children
                Element.Parent.Peek.RemoveChild(Child)
                For Each GrandChild As ElementNode In Child.Children
                    Child.Parent.Peek.RemoveChild(GrandChild)
                Next
                Child.Parent.Pop()
            Next
        End If
        ' Expanded so the restored node shows its children at once.
        Element.IsExpanded = True
    End Sub

    ''' <summary>
    ''' Navigiert nach oben bis zu einem Node vom Typ Element
    ''' </summary>
    Public Function GetParentElement(Element As ElementNode) As ElementNode
        ' Climbs display parents through Parent.Peek until an element; an element returns itself,
        ' e.g. a medium under a point under an interface under E returns E.
        If Element.ElementType = ElementType.Element Then
            GetParentElement = Element
        Else
            If Element.Parent.Peek.ElementType = ElementType.Element Then
                GetParentElement = Element.Parent.Peek
            Else
                GetParentElement = GetParentElement(Element.Parent.Peek)
            End If
        End If
    End Function

    ''' <summary>
    ''' Navigiert zum ersten Connection Point nach oben.
    ''' </summary>
    Public Function GetFirstCP(Element As ElementNode) As ElementNode
        ' Returns the first node on the way up whose display parent is an interface; for a medium
        ' below a point this is that point, and the start node itself counts when its parent is an
        ' interface.
        If Element.Parent.Peek.ElementType = ElementType.Interface Then
            GetFirstCP = Element
        Else
            GetFirstCP = GetFirstCP(Element.Parent.Peek)
        End If
    End Function

    Public Function GetParentInterface(Element As ElementNode) As ElementNode
        If Element IsNot Nothing Then
            ' Wenn das aktuell gewählte Element(Medium / CP / Interface(Durchschaltport)) selbst ein Interface ist, dann 
            ' prüfen, ob das erste Kind ebenfalls ein Interface ist. Wenn ja kann die Suche nach dem Parent-Interface hier enden 
            ' (das aktuelle Element ist dann das Eltern-Interface), ...
            If Element.ElementType = ElementType.Interface AndAlso CType(Element.Children.ElementAtOrDefault(0), ElementNode).ElementType = ElementType.ConnectionPoint Then
                GetParentInterface = Element
                '... andernfalls muss noch weiter nach oben geforscht werden
            Else
                GetParentInterface = GetParentInterface(Element.Parent.Peek)
            End If
        Else
            GetParentInterface = Nothing
        End If
    End Function

    Public Sub ChangeDetailLevel(oldLevel As Integer, newLevel As Integer, Element As ElementNode)
        ' A change by more than one level is made one level at a time, so media, points and
        ' interfaces are hidden and shown again in the same order as by single steps.
        If Math.Abs(newLevel - oldLevel) > 1 Then
            ' E.g. from 0 to 3 the calls become 0 to 1, then 1 to 3, which splits again into 1 to
            ' 2 and 2 to 3, each walking the whole subtree.
            Dim stepLevel As Integer = oldLevel + Math.Sign(newLevel - oldLevel)
            ChangeDetailLevel(oldLevel, stepLevel, Element)
            ChangeDetailLevel(stepLevel, newLevel, Element)
            Exit Sub
        End If

        ' Aktuelles Element deaktivieren
        If Not Element.Name.ToLower Like "*standard*" Then
            ' An interface nested directly in an interface of the same name is hidden on any level
            ' change while visible; a hidden interface nested in an interface is shown again while
            ' the old level is below Ohne_Schnittstellen.
            If Element.ElementType = ElementType.Interface AndAlso Element.Parent.Peek.ElementType = ElementType.Interface AndAlso Element.Name = Element.Parent.Peek.Name AndAlso Not m_DisabledChildren.Contains(Element) Then
                DisableElement(Element)
            ElseIf Element.ElementType = ElementType.Interface AndAlso Element.Parent.Peek.ElementType = ElementType.Interface AndAlso m_DisabledChildren.Contains(Element) AndAlso oldLevel < DetailLevel.Ohne_Schnittstellen Then
                EnableElement(Element)
            ElseIf Element.ElementType = ElementType.Medium AndAlso oldLevel < DetailLevel.Ohne_Medien AndAlso newLevel = DetailLevel.Ohne_Medien Then
                DisableElement(Element)
            ElseIf Element.ElementType = ElementType.Medium AndAlso oldLevel = DetailLevel.Ohne_Medien AndAlso newLevel < DetailLevel.Ohne_Medien Then
                EnableElement(Element)
            ElseIf Element.ElementType = ElementType.ConnectionPoint AndAlso oldLevel < DetailLevel.Ohne_Verbindungspunkte AndAlso newLevel = DetailLevel.Ohne_Verbindungspunkte Then
                DisableElement(Element)
            ElseIf Element.ElementType = ElementType.ConnectionPoint AndAlso oldLevel = DetailLevel.Ohne_Verbindungspunkte AndAlso newLevel < DetailLevel.Ohne_Verbindungspunkte Then
                EnableElement(Element)
            ElseIf Element.ElementType = ElementType.Interface AndAlso oldLevel < DetailLevel.Ohne_Schnittstellen AndAlso newLevel = DetailLevel.Ohne_Schnittstellen Then
                DisableElement(Element)
            ElseIf Element.ElementType = ElementType.Interface AndAlso oldLevel = DetailLevel.Ohne_Schnittstellen AndAlso newLevel < DetailLevel.Ohne_Schnittstellen AndAlso Element.Parent.Peek.ElementType <> ElementType.Interface Then
                EnableElement(Element)
            End If
        End If
        ' Only calls made outside the disabled-list walk descend. Going down, hidden nodes are no
        ' longer children of anything visible, so m_DisabledChildren is walked instead, from the
        ' end because EnableElement removes entries; going up, children are walked from the end so
        ' a child removed by DisableElement does not shift those still to visit.
        If Not m_IsInDisChild Then
            If newLevel < oldLevel Then
                m_IsInDisChild = True
                For i = m_DisabledChildren.Count - 1 To 0 Step -1
                    ChangeDetailLevel(oldLevel, newLevel, m_DisabledChildren(i))
                Next
                m_IsInDisChild = False
            Else
                For i = Element.Children.Count - 1 To 0 Step -1
                    ChangeDetailLevel(oldLevel, newLevel, CType(Element.Children.ElementAtOrDefault(i), ElementNode))
                Next
            End If
        End If
    End Sub

    Private Sub ExpandElement(Element As TreeNode)
        Element.IsExpanded = True
        For Each Child As TreeNode In Element.Children
            ExpandElement(Child)
        Next
    End Sub

    Private Sub ExpandFromRoot(Element As ElementNode)
        ' Expands every ancestor through Parent.Peek up to the root, so a search hit becomes
        ' visible.
        If Element.Parent.Peek IsNot Nothing Then
            Element.Parent.Peek.IsExpanded = True
            ExpandFromRoot(Element.Parent.Peek)
        End If
    End Sub

    Private Sub SearchTree(Element As ElementNode)

        ' Each node is also looked up as an HID so its entry's HID, name and serial number can
        ' match; a node that does not resolve is matched on its own name and ID only.
        Dim PIDXEntry As PIDXEntry = DataElements.SelectElement(m_ds, New HID(Element.ID), "")
        ' Candidates and SuchText are lowercased, and SuchText is used as a Like pattern.
        ' Wildcards such as * and ? apply, and without them only a value equal to the whole
        ' text matches.
        If (PIDXEntry IsNot Nothing AndAlso (PIDXEntry.HID.ToString.ToLower Like LCase(SuchText) OrElse PIDXEntry.Name.ToLower Like LCase(SuchText) OrElse PIDXEntry.SerialNr.ToLower Like LCase(SuchText))) OrElse Element.Name.ToLower Like LCase(SuchText) OrElse Element.ID.ToLower Like LCase(SuchText) Then

            ' E.g. SuchText "*kabel*" matches a node named "Patchkabel 3". The first hit in
            ' depth-first order is expanded into view and selected, which runs the SelectedElement
            ' setter and can sync the object tree.
            ExpandFromRoot(Element)

            SelectedElement = Element
            m_ElementFound = True
        Else
            ' Children are searched only when this node did not match, and the loop stops once any
            ' hit is found.
            For Each Child As ElementNode In Element.Children
                SearchTree(Child)
                If m_ElementFound Then Exit For
            Next
        End If

    End Sub

    Private Sub StartSearch()
        ' Runs on the UI thread via the timer. Only items without a display parent are used as
        ' starting points, since SearchTree descends into children itself.
        m_ElementFound = False

        For Each Child As ElementNode In Me.m_TreeData.Items
            If Child.Parent.Peek Is Nothing Then
                SearchTree(Child)
                If m_ElementFound Then Exit For
            End If
        Next
    End Sub

    Private Sub RestartSearchTimer()
        ' Stop then Start resets the countdown to the full 500 ms.
        m_SearchTimer.Stop()
        m_SearchTimer.Start()
    End Sub

#End Region

#Region "Eventmethods"

    Private Sub m_SearchTimer_Elapsed(sender As Object, e As ElapsedEventArgs) Handles m_SearchTimer.Elapsed
        ' Elapsed is raised on a thread-pool thread, so the search is posted to the view's
        ' dispatcher; it changes SelectedElement and tree nodes bound to the UI.
        m_View.Dispatcher.BeginInvoke(New System.Action(AddressOf StartSearch))
    End Sub

#End Region
#Region "Command handlers"

    Private Sub OnExpand(param As Object)
        ' Expands the selected node's subtree, or the first tree item when nothing is selected; an
        ' empty tree with no selection does nothing.
        Dim Element As ElementNode = SelectedElement
        If Element Is Nothing AndAlso TreeData.Items.Count > 0 Then
            Element = CType(TreeData.Items(0), ElementNode)
        End If
        If Element IsNot Nothing Then
            ExpandElement(Element)
        End If

    End Sub

    Private Sub OnNewView(param As Object)
        Dim Name As String = InputBox("Geben Sie den Namen der neuen View ein.", "View erstellen...")
        ' A cancelled or empty input gives an empty string, and nothing is created.
        If Name <> String.Empty Then
            ' The new row belongs to the selected schema and starts with UID Guid.Empty, which
            ' OnSaveView hands to SaveView and then replaces with the UID it returns. Selecting it
            ' clears the tree, so a new view starts empty.
            Dim Newrow As DataRowView = Views.AddNew()
            Newrow.Item("Name") = Name
            Newrow.Item("Schema_UID") = SelectedSchema("UID")
            Newrow.Item("UID") = Guid.Empty
            SelectedView = Newrow
        End If
    End Sub

    Private Function OnCanNewView(param As Object) As Boolean
        Return SelectedSchema IsNot Nothing
    End Function

    Private Sub OnSaveView(param As Object)
        Try
            If TreeData.Items.Count > 0 Then
                Dim RootElements As String = ""
                For Each RootElement As ElementNode In TreeData.Items
                    ' Only level-0 items, the roots, are stored, each followed by ';', e.g. roots
                    ' A and B give "A;B;", the form the SelectedView setter splits.
                    If RootElement.Level = 0 Then
                        RootElements &= RootElement.ID & ";"
                    End If
                Next

                SelectedView.Item("RootElementID") = RootElements
                ' The returned UID is written back so the next save of this view passes its stored
                ' UID.
                SelectedView.Item("UID") = ModuleLayers.CPS.DBLayerCPS.SaveView(m_ds, SelectedView.Item("UID"), RootElements, SelectedView.Item("Schema_UID"), SelectedView.Item("Name"))
            Else
                ' With an empty tree the view is saved with no roots.
                SelectedView.Item("RootElementID") = ""
                m_SelectedView.Item("UID") = ModuleLayers.CPS.DBLayerCPS.SaveView(m_ds, SelectedView.Item("UID"), "", SelectedView.Item("Schema_UID"), SelectedView.Item("Name"))
            End If
        Catch ex As System.Exception
            LogHandler.ShowError(GetType(VerkabMainViewModel), "Fehler beim Speichern der Ansicht.", ex)
        End Try
    End Sub

    Private Function OnCanSaveView(param As Object) As Boolean
        Return SelectedView IsNot Nothing
    End Function

    Private Sub OnDisconnect(param As Object)
        ' Speichert die Anzahl entfernter Verbindungen
        Dim RemovedConnections As List(Of Guid) = New List(Of Guid)

        'Medium löschen
        RemovedConnections = ModuleLayers.CPS.DBLayerCPS.DisconnectElement(m_ds, SelectedElement.ID)

        'Unlöslicher Knoten (sofern vorhanden)
        Dim unLoesKn As ElementNode
        'Knoten, der bei Löschen von Verbindungen übrig bleibt (wird nach Bearbeitung des Vorgangs aufgeklappt)
        Dim toExpand As ElementNode
        'Sämtliche Verbindungspunkte (CPs), die von der Verbindung mit dem KNoten betroffen sind und ihrerseits Verbindungspunkte am Knoten
        Dim CPEntries As List(Of ElementNode)
        'Sämtliche Verbindungspunkte, die mit dem Knoten vorher verbunden waren (also die einfach nur getrennt werden)
        Dim disCPs As List(Of ElementNode)

        ' DisconnectElement has removed every connection of the selected element; the GUIDs it
        ' returned are taken out of every tree's CPList so the freed points can be listed again on
        ' rebuild.
        If RemovedConnections IsNot Nothing AndAlso RemovedConnections.Count > 0 Then
            'Entfernte Verbindungen aus der Liste der verbundenen Knoten entfernen
            For Each connectionID As Guid In RemovedConnections
                For Each treedataValue In CPList.Values
                    treedataValue.Remove(connectionID)
                Next
            Next

            'Elternknoten finden => der bleibt beim Disconnect über und muss später noch expanded werden -> toExpand
            toExpand = GetParentElement(SelectedElement)

            'Unlösbaren Knoten finden (kann noch verbunden sein und muss erstmal überprungen werden)
            unLoesKn = GetParentInterface(SelectedElement)

            'Finde getrennten Knoten
            disCPs = GetDisconnectedCPs(RemovedConnections, unLoesKn)

            ' For an element hung across a cable, GetParentInterface climbs past the far
            ' interface, whose first child is the element, to the near interface holding points,
            ' and those of its points among the removed connections are rebuilt. For a root there
            ' is no such interface, GetDisconnectedCPs returns Nothing, and the element's own
            ' points leave CPList before the element is rebuilt.
            If disCPs IsNot Nothing Then
                'Baume der getrennten Knoten erneuern
                For Each disCP As ElementNode In disCPs
                    BuildChildrenTree(disCP)
                    ' UpdateChildren refreshes the displayed children of the rebuilt node.
                    TreeData.UpdateChildren(disCP)
                Next
            Else
                'Unlöslichen Knoten selbst trennen
                'Finde getrennten Knoten
                CPEntries = GetDisconnectedCPs(Nothing, SelectedElement)

                'Tree der vom unlösbaren (aber selbst trennbaren) Element ausmachenden CPs erneuern
                For Each CPEntry As ElementNode In CPEntries
                    For Each treedataValue In CPList.Values
                        treedataValue.Remove(New Guid(CPEntry.ID))
                    Next
                Next

                ' Rebuilding the element after its points left CPList lets its interfaces list
                ' those points again.
                BuildChildrenTree(SelectedElement)
                TreeData.UpdateChildren(SelectedElement)
            End If

            'Aufgeklappten Eltern-Knoten erneuern
            toExpand.IsExpanded = True
        End If
    End Sub

    ''' <summary>
    ''' Create a list cf connections between CP and Selected-CP by comparing the connections with the search-id 
    ''' from disconnect command. Disconnect said connection and returns list of connections disconnected.
    ''' So connections can be removed from every CPList entry to ensure, this connections won't be searched again,
    ''' if not already connected.
    ''' </summary>
    ''' <param name="CP">ElementNode typed CP, that contains connection to selected element</param>
    ''' <returns name="Connections">Connection list containing all deleted connections</returns>
    Private Function DisconnectCP(CP As ElementNode) As List(Of Integer)
        'Liste der entfernten Verbindungen bei abschließendem Rückgabewert
        Dim RemovedConnections As List(Of Integer) = New List(Of Integer)
        'Datatable welche später die Verbindungspunkte mit den Gegenverbindungspunkten beinhaltet
        Dim CPOpposites As DataTable = ModuleLayers.CPS.DBLayerCPS.SelectMediumInstance(m_ds, New Guid(CP.ID), SelectedSchema.Item("UID"))

        ' With no medium on the point an empty list is returned; a medium counts only when an
        ' opposite point exists for it in the selected schema.
        If CPOpposites.Rows.Count > 0 Then
            For Each CPOpposite As DataRow In CPOpposites.Rows
                'CP-Kurzfunktion prüfen und falls gegeben durchführen (Verbindung trennen)
                'Sofern keine gegenüberliegenden Verbindungen, Funktion überspringen
                If ModuleLayers.CPS.DBLayerCPS.SelectOppositeCPInstance(m_ds, CPOpposite.Item("UID"), New Guid(CP.ID), SelectedSchema.Item("UID")).Rows.Count > 0 Then
                    'Löschung durchführen und gelöschte Verbindungen dem Rückgabewert hinzufügen (unretrievableconnections)
                    RemovedConnections.AddRange(ModuleLayers.CPS.DBLayerCPS.DeleteConnection(m_ds, CPOpposite.Item("UID")))
                End If
            Next

            'Liste der gelöschten Verbindungen zurückgeben
            DisconnectCP = RemovedConnections
        Else
            'Liste leer zurückgeben
            DisconnectCP = New List(Of Integer)
        End If
    End Function

    ''' <summary>
    ''' For an interface, returns its connection-point children whose GUID is in CPIDs; for an
    ''' element, all connection points of its interfaces. It returns Nothing for a missing
    ''' element or a node of another type.
    ''' </summary>
    Public Function GetDisconnectedCPs(CPIDs As List(Of Guid), Element As ElementNode) As List(Of ElementNode)
        ' CPIDs is read only in the interface branch, so Nothing is accepted together with an
        ' element, as OnDisconnect passes it.
        If Element IsNot Nothing Then
            If Element.ElementType = ElementType.Interface Then
                Dim CPEntries As New List(Of ElementNode)
                For Each CPEntry As ElementNode In Element.Children
                    ' Point IDs are GUID strings; New Guid parses them for the comparison.
                    If CPEntry.ElementType = ElementType.ConnectionPoint AndAlso CPIDs.Contains(New Guid(CPEntry.ID)) Then
                        CPEntries.Add(CPEntry)
                    End If
                Next
                GetDisconnectedCPs = CPEntries
            ElseIf Element.ElementType = ElementType.Element Then
                Dim CPEntries As New List(Of ElementNode)
                ' Only interfaces directly under the element are searched; points lifted there by
                ' hidden interfaces are not collected.
                For Each Coupling As ElementNode In Element.Children
                    If Coupling.ElementType = ElementType.Interface Then
                        For Each CPEntry As ElementNode In Coupling.Children
                            If CPEntry.ElementType = ElementType.ConnectionPoint Then
                                CPEntries.Add(CPEntry)
                            End If
                        Next
                    End If
                Next
                GetDisconnectedCPs = CPEntries
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function

    Private Function OnCanDisconnect(param As Object) As Boolean
        ' Offered only for element nodes that the data layer reports as connected.
        If SelectedElement IsNot Nothing AndAlso SelectedElement.ElementType = ElementType.Element Then
            Return ModuleLayers.CPS.DBLayerCPS.IsConnected(m_ds, SelectedElement)
        End If
        Return False
    End Function

    Private Sub OnDisconnectSingle(param As Object)
        ' Speichert die Anzahl entfernter Verbindungen
        Dim RemovedConnections As List(Of Guid) = New List(Of Guid)

        'Einfache Verbindung trennen
        If SelectedElement.ElementType = ElementType.Medium Then
            ' For any other node kind the list stays empty and the handler does nothing.
            RemovedConnections = ModuleLayers.CPS.DBLayerCPS.DeleteConnection(m_ds, New Guid(SelectedElement.ID))
        End If

        'Unlöslicher Knoten (sofern bei Löschung vorhanden)
        Dim unLoesKn As ElementNode
        'Knoten, der bei Löschung übrig bleibt (wird nach bearbeitung des Vorgangs aufgeklappt)
        Dim toExpand As ElementNode
        'Sämtliche Verbindungspunkte, die mit dem Knoten vorher verbunden waren (also die einfach nur getrennt werden)
        Dim disCPs As List(Of ElementNode)

        If RemovedConnections IsNot Nothing AndAlso RemovedConnections.Count > 0 Then
            For Each connectionID As Guid In RemovedConnections
                For Each treedataValue In CPList.Values
                    treedataValue.Remove(connectionID)
                Next
            Next

            ' Captured before any rebuild, while the medium's parent chain is still in place: the
            ' element above stays and is expanded at the end.
            toExpand = GetParentElement(SelectedElement)

            'Unlösbaren Knoten finden (kann noch verbunden sein und muss erstmal überprungen werden)
            unLoesKn = GetParentInterface(SelectedElement)

            'Finde getrennten Knoten
            disCPs = GetDisconnectedCPs(RemovedConnections, unLoesKn)

            ' Without a parent interface there are no freed points to rebuild.
            If disCPs IsNot Nothing Then
                'Baume der getrennten Knoten erneuern
                For Each disCP As ElementNode In disCPs
                    BuildChildrenTree(disCP)
                    TreeData.UpdateChildren(disCP)
                Next
            End If

            'Aufgeklappten Eltern-Knoten erneuern
            toExpand.IsExpanded = True
        End If
    End Sub

    Private Function OnCanDisconnectSingle(param As Object) As Boolean
        ' Offered only for media that the data layer still reports as connected.
        If SelectedElement IsNot Nothing AndAlso SelectedElement.ElementType = ElementType.Medium Then
            Return ModuleLayers.CPS.DBLayerCPS.IsConnected(m_ds, SelectedElement)
        End If
        Return False
    End Function

    Private Sub OnEditMedium(param As Object)
        ' Opens a modal dialog hosting MediumEdit, resolved through the container, with the
        ' selected medium's instance loaded; the dialog sizes itself to its content.
        Dim dlg As FDialog = FDialog.CreateDialog(Of MediumEdit)("Medium", m_Container)
        CType(dlg.Content, MediumEdit).Medium = ModuleLayers.CPS.DBLayerCPS.SelectMediumInstanceByID(m_ds, New Guid(SelectedElement.ID))
        dlg.SizeToContent = SizeToContent.WidthAndHeight
        dlg.ShowDialog()
    End Sub

    Private Function OnCanEditMedium(param As Object) As Boolean
        Return SelectedElement IsNot Nothing AndAlso SelectedElement.ElementType = ElementType.Medium
    End Function

    Private Sub OnRemoveElement(param As Object)
        ' Only roots reach here, per OnCanRemoveElement; the ID leaves the HID list and the node
        ' leaves the tree.
        m_ElementHIDList.Remove(SelectedElement.ID)
        m_TreeData.RemoveNode(SelectedElement)
    End Sub

    Private Function OnCanRemoveElement(param As Object) As Boolean
        ' Only element nodes with no display parent, the roots, can be removed.
        Return SelectedElement IsNot Nothing AndAlso SelectedElement.ElementType = ElementType.Element AndAlso SelectedElement.Parent.Peek Is Nothing
    End Function

    Private Sub OnDrawPlan(param As Object)
        ' Toggles the plan: choosing the element already drawn turns the overlay off, and any
        ' other element becomes the new root of the drawing.
        If m_RootElementForDrawing Is m_SelectedElement Then
            m_RootElementForDrawing = Nothing
        Else
            m_RootElementForDrawing = m_SelectedElement
        End If

        If m_RootElementForDrawing IsNot Nothing Then
            ' The overlay is registered on the current document's graph under the handler name
            ' VerkabelungHandler, with 99 passed as given; turning it off sets that handler to
            ' Nothing.
            XMLDoc.CurrentXMLDoc.GraphDoc.SetExternalDrawObjectsDelegate("VerkabelungHandler", AddressOf ExtDraw, 99)
        Else
            XMLDoc.CurrentXMLDoc.GraphDoc.SetExternalDrawObjectsDelegate("VerkabelungHandler", Nothing, 99)
        End If
    End Sub

    Private Function OnCanDrawPlan(param As Object) As Boolean
        Return SelectedElement IsNot Nothing AndAlso SelectedElement.ElementType = ElementType.Element
    End Function

    Private Function OnCanSelectInTree() As Boolean
        Return True
    End Function

    Private Sub OnSelectInTree(param As Object)

    End Sub

    Private Sub OnShowGrafik(param As Object)

    End Sub

    Private Function OnCanShowGrafik(param As Object) As Boolean
        Return True
    End Function

#End Region
#Region "INotifyPropertyChanged-Implementation"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub OnPropertyChanged(Name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
    End Sub

#End Region
#Region "Eventhandler"

#Region "Displaycontroll"
    Private Sub OnXmlDocChanged(e As Events.XmlDocChangedEventArgs)
        ' A newly loaded document gets the overlay handler again while a plan is active, so the
        ' plan follows document changes.
        If e.XmlDoc IsNot Nothing AndAlso e.XmlDoc.GraphDoc IsNot Nothing AndAlso m_RootElementForDrawing IsNot Nothing Then

            e.XmlDoc.GraphDoc.SetExternalDrawObjectsDelegate("VerkabelungHandler", AddressOf ExtDraw, 99)

        End If
    End Sub
#End Region

#End Region
#Region "External drawing methods"

    Private Sub ExtDraw(sender As Object, e As ExternalDrawObjectsEventArgs)

        ' Draws only in normal overlay mode and while a plan root is set. The first graph object
        ' whose HID or RKVId equals the root ID gets a red frame and anchors the drawing of the
        ' tree below the root; the loop stops after that object.
        If e.OverlayDrawMode = ISHGDocument.OverlayDrawModeEnum.Normal AndAlso XMLDoc.CurrentXMLDoc IsNot Nothing AndAlso XMLDoc.CurrentXMLDoc.GraphDoc IsNot Nothing AndAlso m_RootElementForDrawing IsNot Nothing Then
            For Each GBase As ISHGBase In CType(XMLDoc.CurrentXMLDoc.GraphDoc.GraphObjects, ArrayList)
                If GBase.HID = m_RootElementForDrawing.ID.ToString OrElse GBase.RKVId = m_RootElementForDrawing.ID.ToString Then

                    DrawElement(e.Graphics, GBase, Brushes.Red, m_Rahmendicke)

                    DrawChildren(e, m_RootElementForDrawing, GBase)
                    Return
                End If
            Next
        End If

    End Sub

    Private Function GetPoints(Base As ISHGBase) As PointF()
        Dim Points As New List(Of ISHPoint)
        ' An icon yields its four corners around its centre X, Y, using the scaled size when
        ' Scaled is set; Y grows upward here, so the top edge is Y plus half the height. E.g. X
        ' 10, Y 20, width 4, height 2, unscaled: (8,21), (12,21), (12,19), (8,19).
        If TypeOf Base Is ISHGIcon Then
            With CType(Base, ISHGIcon)
                Dim ActualHeight As Double
                Dim ActualWidth As Double

                If .Scaled Then
                    ActualHeight = .Height * .Scale
                    ActualWidth = .Width * .Scale
                Else
                    ActualHeight = .Height
                    ActualWidth = .Width
                End If

                Dim StartObjPointX As Double = Base.X - ActualWidth / 2
                Dim StartObjPointY As Double = Base.Y + ActualHeight / 2

                ' obenlinks
                Points.Add(New ISHPoint(StartObjPointX, StartObjPointY))

                ' obenrechts
                Points.Add(New ISHPoint(StartObjPointX + ActualWidth, StartObjPointY))

                ' untenrechts
                Points.Add(New ISHPoint(StartObjPointX + ActualWidth, StartObjPointY - ActualHeight))

                ' untenlinks
                Points.Add(New ISHPoint(StartObjPointX, StartObjPointY - ActualHeight))
            End With
        ElseIf TypeOf Base Is ISHGGroupInstance Then
            ' A group instance yields only its insertion point, which DrawElement then skips
            ' because it needs at least two points; other object types give an empty array.
            Points.Add(New ISHPoint(Base.X, Base.Y))
        End If

        Return XMLDoc.CurrentXMLDoc.GraphDoc.TransformPoints(Points.ToArray)
    End Function

    Private Sub DrawElement(g As Graphics, Base As ISHGBase, Brush As Brush, Width As Single)
        Dim Points As PointF() = GetPoints(Base)
        If Points IsNot Nothing AndAlso Points.Length > 1 Then
            Using p As New Pen(Brush, Width)
                g.DrawPolygon(p, Points)
            End Using
        End If
    End Sub

    Private Sub DrawChildren(e As ExternalDrawObjectsEventArgs, Element As ElementNode, Base As ISHGBase)
        'Nur Connections, die aus Parentrichtung kommen
        If Element.HasChildren Then
            For Each Child As ElementNode In Element.Children
                ' An element carrying the root's ID is not drawn again; its subtree is still
                ' walked with the current anchor.
                If Child.ElementType = ElementType.Element AndAlso Child.ID <> m_RootElementForDrawing.ID Then
                    For Each tmpBase As ISHGBase In CType(XMLDoc.CurrentXMLDoc.GraphDoc.GraphObjects, ArrayList)
                        If tmpBase.HID = Child.ID.ToString OrElse tmpBase.RKVId = Child.ID.ToString Then

                            DrawElement(e.Graphics, tmpBase, Brushes.Green, m_Rahmendicke)
                            DrawConnection(e.Graphics, Base, tmpBase, Brushes.Blue, m_Liniendicke)

                            DrawChildren(e, Child, tmpBase)
                            Exit For
                        End If
                    Next
                Else
                    DrawChildren(e, Child, Base)
                End If

            Next
        End If
    End Sub

    Private Sub DrawConnection(g As Graphics, Poly1 As PointF(), Poly2 As PointF(), Brush As Brush, Width As Single)
        ' Builds an orthogonal route between two boxes that are apart horizontally: out of the
        ' facing side of the first box at its vertical middle, to the horizontal midpoint between
        ' them, along that x to the second box's middle height, and into its facing side. E.g. box
        ' 1 at x 0 to 10, y 10 to 20 and box 2 at x 30 to 40, y 40 to 50 give (10,15), (20,15),
        ' (20,45), (30,45); boxes overlapping in x draw nothing.
        Dim Element1Pos As ElementPosition = GetElementPosition(Poly1)
        Dim Element2Pos As ElementPosition = GetElementPosition(Poly2)

        Dim Points As New List(Of PointF)

        If Element1Pos.Right < Element2Pos.Left Then
            Points.Add(New PointF(CSng(Element1Pos.Right), CSng((Element1Pos.Bottom + Element1Pos.Top) / 2)))
            Points.Add(New PointF(CSng((Element1Pos.Right + Element2Pos.Left) / 2), CSng((Element1Pos.Bottom + Element1Pos.Top) / 2)))
            Points.Add(New PointF(CSng((Element1Pos.Right + Element2Pos.Left) / 2), CSng((Element2Pos.Bottom + Element2Pos.Top) / 2)))
            Points.Add(New PointF(CSng(Element2Pos.Left), CSng((Element2Pos.Bottom + Element2Pos.Top) / 2)))
        ElseIf Element2Pos.Right < Element1Pos.Left Then
            Points.Add(New PointF(CSng(Element1Pos.Left), CSng((Element1Pos.Bottom + Element1Pos.Top) / 2)))
            Points.Add(New PointF(CSng((Element1Pos.Left + Element2Pos.Right) / 2), CSng((Element1Pos.Bottom + Element1Pos.Top) / 2)))
            Points.Add(New PointF(CSng((Element1Pos.Left + Element2Pos.Right) / 2), CSng((Element2Pos.Bottom + Element2Pos.Top) / 2)))
            Points.Add(New PointF(CSng(Element2Pos.Right), CSng((Element2Pos.Bottom + Element2Pos.Top) / 2)))
        End If

        If Points.Count > 0 Then
            Using p As New Pen(Brush, Width)
                g.DrawLines(p, Points.ToArray)
            End Using
        End If
    End Sub

    Private Sub DrawConnection(g As Graphics, Icon1 As ISHGBase, Icon2 As ISHGBase, Brush As Brush, Width As Single)
        ' Draws a straight line between the insertion points of the two graph objects, transformed
        ' the same way as the frames.
        Dim Points As New List(Of ISHPoint)
        Points.Add(New ISHPoint(Icon1.X, Icon1.Y))
        Points.Add(New ISHPoint(Icon2.X, Icon2.Y))

        Dim DrawPoints As PointF() = XMLDoc.CurrentXMLDoc.GraphDoc.TransformPoints(Points.ToArray)

        If DrawPoints.Count > 0 Then
            Using p As New Pen(Brush, Width)
                g.DrawLines(p, DrawPoints)
            End Using
        End If
    End Sub



    Private Function GetElementPosition(Poly As PointF()) As ElementPosition
        ' Bounding box of the polygon, seeded with the first point, so the array must not be
        ' empty. E.g. points (8,21), (12,21), (12,19) give Left 8, Right 12, Top 21, Bottom 19,
        ' Height 2 and Width 4.
        Dim Left As Single = Poly(0).X
        Dim Right As Single = Poly(0).X
        Dim Top As Single = Poly(0).Y
        Dim Bottom As Single = Poly(0).Y

        For Each Point As PointF In Poly
            If Point.X < Left Then
                Left = Point.X
            End If
            If Point.X > Right Then
                Right = Point.X
            End If

            If Point.Y > Top Then
                Top = Point.Y
            End If
            If Point.Y < Bottom Then
                Bottom = Point.Y
            End If
        Next

        Return New ElementPosition(Left, Right, Top, Bottom, Top - Bottom, Right - Left)
    End Function
#End Region

End Class
