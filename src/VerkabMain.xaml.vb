Imports System.ComponentModel
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports TORRANOR.Framework.Core.ModuleLayers.CPS
Imports TORRANOR.[Module].Verkabelung
Imports TORRANOR.Framework.Core
Imports TORTERIO
Imports TORTERIO.XMLStructure
Imports TORTERIO.Wpf.Controls.VTreeView
Imports TORRANOR.Framework.Core.Domain.CPS
Imports Unity
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Input

''' <summary>
''' Two-tab view. The first tab collects dropped devices into one tree. The second tab shows one
''' device per side, and ports are connected by dragging a connection point from one tree onto the
''' other.
''' </summary>
Public Class VerkabMain
    ''' <summary>
    ''' DelegateType
    ''' </summary>
    ''' <param name="element">UIElement</param>
    ''' <returns>Position</returns>
    Public Delegate Function GetPositionDelegate(ByVal element As IInputElement) As Point

    Private m_ViewModel As VerkabMainViewModel

    ''' <summary>
    ''' IUnityContainer
    ''' </summary>
    Private m_Container As IUnityContainer

    ''' <summary>
    ''' DataSource
    ''' </summary>
    Private m_ds As TORTERIODataSource

    ''' <summary>
    ''' ApplicationSpace
    ''' </summary>
    Private m_AppSpace As ApplicationSpace

#Region "Public Methods and Operators"

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="container">IUnityContainer</param>
    ''' <param name="ds">TORTERIODataSource</param>
    ''' <param name="appSpace">ApplicationSpace</param>
    Public Sub New(ByVal container As IUnityContainer, ByVal ds As TORTERIODataSource, ByVal appSpace As ApplicationSpace)
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Any failure while wiring the view model is reported and swallowed, so the control is
        ' still created, possibly without schemata or tree data.
        Try
            m_ds = ds
            m_Container = container
            m_AppSpace = appSpace

            'Lade View-Model
            m_ViewModel = container.Resolve(Of VerkabMainViewModel)()

            'Setze View-Model als DataContext
            DataContext = m_ViewModel
            ' The view model gets a back reference to this view before TreeData and the schema
            ' list are set.
            m_ViewModel.View = Me

            'Setzte die TreeData des TreeViews
            m_ViewModel.TreeData = trvVerkabelt.Data

            'Forme Schema-Combobox
            m_ViewModel.LoadSchemata()

        Catch ex As Exception

            ' Only the fixed message and the exception are shown; construction continues as if
            ' nothing had been thrown.
            LogHandler.ShowError(GetType(VerkabMain), "Fehler beim Laden der Beziehungsübersicht.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Label trägt Daten beim Ziehen
    ''' </summary>
    ''' <param name="sender">Sender</param>
    ''' <param name="e">MouseEventArgs</param>
    Private Sub Label_MouseDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        ' DragDrop.DoDragDrop blocks until the drop finishes. It carries the label's DataContext
        ' with a copy effect.
        DragDrop.DoDragDrop(CType(sender, DependencyObject), CType(sender, FrameworkElement).DataContext, DragDropEffects.Copy)
    End Sub

    ''' <summary>
    ''' Daten fallen auf Verkabe-Canvas
    ''' </summary>
    ''' <param name="sender">Sender</param>
    ''' <param name="e">DragEventArgs</param>
    Private Sub trvVerkabelt_Drop(ByVal sender As Object, ByVal e As System.Windows.DragEventArgs)
        ' Accepts the same two formats that trvVerkabelt_DragOver allows: a PIDXNode, or a
        ' TreeNode array holding exactly one node.
        Dim item As PIDXNode

        Try
            item = Nothing
            If e.Data.GetDataPresent(GetType(PIDXNode)) Then
                item = CType(e.Data.GetData(GetType(PIDXNode)), PIDXNode)
            ElseIf e.Data.GetDataPresent(GetType(TORTERIO.Wpf.Controls.VTreeView.TreeNode())) Then
                Dim TreeNodes() As TORTERIO.Wpf.Controls.VTreeView.TreeNode
                TreeNodes = CType(e.Data.GetData(GetType(TORTERIO.Wpf.Controls.VTreeView.TreeNode())), TORTERIO.Wpf.Controls.VTreeView.TreeNode())
                ' A multi-node drag is not taken here. The single node is cast to PIDXNode, and
                ' any other node type throws into the Catch below.
                If TreeNodes.Length = 1 Then item = CType(TreeNodes(0), PIDXNode)
            End If
            Dim InterfacesAnlage As DataTable
            InterfacesAnlage = DBLayerCPS.SelectInterfaceDefinitions(m_ds, item.PIDXElement.TypeId)

            Dim AktuellerBenutzer As Integer
            AktuellerBenutzer = m_AppSpace.SecurityProvider.ELDATIASecurityProperty.CurrentUser.ID

            'Hole aus der ID der Anlage alle Interfaces zu der Anlage und erstelle in der IH die Interfaces des Elements
            If InterfacesAnlage.Rows.Count > 0 Then
                For Each rowInterface As DataRow In InterfacesAnlage.Rows
                    ' Interfaces are created only for definitions that have no instance for this
                    ' HID yet. Dropping the same device again skips creation, including the
                    ' port-number prompts.
                    If Not DBLayerCPS.ExistsInterfaceInstance(m_ds, CType(rowInterface("UID"), Guid), item.HID) = True Then
                        Dim InterfaceIH As Guid
                        InterfaceIH = DBLayerCPS.CreateInterfaceInstance(m_ds, CType(rowInterface("UID"), Guid), item.HID, "", CType(rowInterface("Name"), String))

                        'Erstelle zu jedem Interface t-Instanzen
                        Dim CPDefinitions As DataTable
                        CPDefinitions = DBLayerCPS.SelectCPDefinitions(m_ds, CType(rowInterface("UID"), Guid))
                        If CPDefinitions.Rows.Count > 0 Then
                            For Each rowCP As DataRow In CPDefinitions.Rows
                                Dim StartPortNumber As Integer = 1
                                ' The user is asked once per connection-point definition, with "1"
                                ' as the default. Input that is not an integer creates no ports
                                ' for that definition, but the interface instance created above
                                ' stays.
                                If Integer.TryParse(InputBox("Geben Sie die erste Portnummer für den Anschlusstyp " & rowCP.Item("DefaultInstanceName") & " ein.", "Portnummer...", "1"), StartPortNumber) Then
                                    ' Ports go one level below the dropped item, for example item
                                    ' level 2 gives ports at level 3. A DBNull in Passthrough is
                                    ' treated as False.
                                    DBLayerCPS.CreateCPInstances(m_ds, CType(rowCP("UID"), Guid), "", InterfaceIH, CInt(rowCP("Anzahl")), CType(rowCP("DefaultInstanceName"), String), CType(rowCP("TYPE_UID"), Guid), item.HID, item.Level + 1, StartPortNumber, CType(If(IsDBNull(rowInterface("Passthrough")) = True, False, rowInterface("Passthrough")), Boolean), AktuellerBenutzer)
                                End If
                            Next
                        End If
                    End If
                Next
            End If

            'Erstelle einen ElementNode oder hole ihn bei einem Element, welches standardisiert ist
            Dim eNode As ElementNode
            Dim dr As DataRow = DataElements.SelectFullElement(m_ds, item.PIDXElement)

            ' Only the presence of the column is checked. If NAME_EXPR exists, its value must not
            ' be DBNull, because CType to String would throw.
            If dr.Table.Columns.Contains("NAME_EXPR") = True Then
                eNode = New ElementNode(item.HID, CType(dr("NAME_EXPR"), String), Nothing, Nothing, item.PIDXElement.TypeId, m_AppSpace, m_ds)
            Else
                eNode = New ElementNode(item.HID, item.PIDXElement.Name, Nothing, Nothing, item.PIDXElement.TypeId, m_AppSpace, m_ds)
            End If

            ' An empty tree takes the dropped device as its first tree, with no connection dialog.
            If m_ViewModel.TreeData.Items.Count = 0 Then
                'Ist der Baum zuvor leer gewesen, dann erstelle den neuen Baum ohne vorherige Elemente
                m_ViewModel.BuildCompleteTree(eNode)
            Else
                'Bekomme via mouse drop position das ListViewItem.... od. ListboxItem....
                'index greift auf das unterste bzw hinterste Element aller Items zu
                Dim idx As Integer = GetCurrentIndex(AddressOf e.GetPosition, trvVerkabelt)

                ' Stays Nothing when the cursor is over no row, or when the row containers are not
                ' generated yet; both cases start a separate tree below.
                Dim ParentElement As ElementNode = Nothing
                If idx > -1 Then
                    Dim itm As Object = GetListViewItem(idx, trvVerkabelt)
                    'Bekomme rootItem
                    ParentElement = m_ViewModel.GetParentElement(CType(CType(itm, ListViewItem).Content, ElementNode))
                End If


                'Wenn keine Selektion vorhanden oder das selektierte Element ein RootElement ist, 
                'dann erstelle einen neuen TreeBaum, ohne den vorhandenen Baum zu löschen.
                If ParentElement IsNot Nothing Then
                    ' The selector works on freshly built copies of both devices, so selections
                    ' inside the dialog never alter the nodes shown in trvVerkabelt.
                    Dim conSelector As FDialog = FDialog.CreateDialog(Of ConnectionPointSelector)("Verbinden...", m_Container)
                    Dim vm As ConnectionPointSelectorViewModel = m_Container.Resolve(Of ConnectionPointSelectorViewModel)()

                    'Erstelle einen extra ElementNode Baum, um zu vermeiden, dass der eigentliche Baum vom ConnectionPoint-Selector manipuliert wird
                    Dim SourceElementNode As ElementNode
                    SourceElementNode = New ElementNode(ParentElement.ID, ParentElement.Name, ParentElement.ElementType, ParentElement.Parent.Peek, ParentElement.TypeUID, m_AppSpace, m_ds)
                    m_ViewModel.BuildTree(SourceElementNode, True)

                    Dim SinkElementNode As ElementNode
                    SinkElementNode = New ElementNode(eNode.ID, eNode.Name, eNode.ElementType, eNode.Parent.Peek, eNode.TypeUID, m_AppSpace, m_ds)
                    m_ViewModel.BuildTree(SinkElementNode, True)

                    conSelector.UIPart.ViewModel = vm

                    'Die Höhe des Dialogs ist nach dem Erstellen des Dialogs nicht definiert; daher wird das Max-Height als Vorlage benutzt um die Position richtig festzulegen
                    conSelector.MaxHeight = 600

                    vm.Source = SourceElementNode
                    vm.Sink = SinkElementNode

                    'Die Größe passt sich an den Inhalt an; die Höhe wird immer löscht, wenn die Breite angepasst wird
                    conSelector.SizeToContent = SizeToContent.WidthAndHeight

                    ' ShowDialog returns a nullable Boolean. Comparing with True treats both False
                    ' and a window closed without a result as cancel, and the dropped element is
                    ' then forgotten.
                    If Not conSelector.ShowDialog = True Then
                        ' In Liste der Elemente löscht den Eintrag des Elements
                        m_ViewModel.ElementHIDList.Remove(eNode.ID)
                    Else
                        Dim CreatedCPInstancesElements As List(Of Guid)
                        ' The selected point IDs are strings and must parse as GUIDs. The
                        ' connection is stored under the currently selected schema, so a schema
                        ' must be selected before dropping.
                        CreatedCPInstancesElements = DBLayerCPS.CreateConnection(m_ds, New Guid(vm.SourceCP.ID), New Guid(vm.SinkCP.ID), "", CType(m_ViewModel.SelectedSchema("UID"), Guid), vm.Medium.Row)

                        For Each CPId As Guid In CreatedCPInstancesElements
                            ' List.Remove drops only the first match. The loop repeats until every
                            ' occurrence of a newly connected point is gone from this tree's list.
                            While m_ViewModel.CPList(m_ViewModel.TreeData).Contains(CPId)
                                m_ViewModel.CPList(m_ViewModel.TreeData).Remove(CPId)
                            End While
                        Next

                        'Bei physikalischer Verbindung wird der Baum oben wieder neu aufgebaut; Unterpunkte mittels Drag&Drop und hinzugefügtem CP, der noch nicht verknüpft ist, werden durch die "nur disablen" Unterklasse nur auf Disable gesetzt; wird CP verbunden, so wird die Verkabelung mittels DB-Query identifiziert und der Verkabelungspunkt unten am Baum wird aufgebaut
                        For Each NewCPInstance As ElementNode In ParentElement.Children
                            ' Only grandchildren of the parent element are compared with the
                            ' returned IDs. Deeper nodes are not rebuilt here.
                            For Each NewCPNewInstance As ElementNode In NewCPInstance.Children
                                If CreatedCPInstancesElements.Contains(New Guid(NewCPNewInstance.ID)) Then
                                    m_ViewModel.BuildChildrenTree(NewCPNewInstance)
                                End If
                            Next
                        Next

                        ' Aktualisiere containers: ElementNode.Parent.Childs(x) = ElementNode
                        ' Rebuilding changes the node's children but not the displayed containers.
                        ' UpdateChildren pushes the new children into the tree view.
                        m_ViewModel.TreeData.UpdateChildren(ParentElement)
                    End If
                Else
                    ' No device under the cursor: the new device is added as another tree, and the
                    ' existing trees stay.
                    m_ViewModel.BuildCompleteTree(eNode)
                End If
            End If

        Catch ex As Exception
            ' The full exception text, including the stack trace, becomes the message.
            LogHandler.ShowError(GetType(VerkabMain), ex.ToString, ex)
        End Try
    End Sub


    ''' <summary>
    ''' Wenn Data-Drop möglich ist
    ''' </summary>
    ''' <param name="sender">Sender</param>
    ''' <param name="e">DragEventArgs</param>
    Private Sub trvVerkabelt_DragOver(ByVal sender As Object, ByVal e As System.Windows.DragEventArgs)
        Try
            ' Starts at None so that an unsupported format, a multi-node drag or an exception in
            ' the swallowing Catch refuses the drop.
            e.Effects = DragDropEffects.None
            If e.Data.GetDataPresent(GetType(PIDXNode)) Then
                e.Effects = DragDropEffects.Copy
            ElseIf e.Data.GetDataPresent(GetType(TORTERIO.Wpf.Controls.VTreeView.TreeNode())) Then
                Dim TreeNodes() As TORTERIO.Wpf.Controls.VTreeView.TreeNode
                TreeNodes = CType(e.Data.GetData(GetType(TORTERIO.Wpf.Controls.VTreeView.TreeNode())), TORTERIO.Wpf.Controls.VTreeView.TreeNode())
                If TreeNodes.Length = 1 Then
                    e.Effects = DragDropEffects.Copy
                End If

            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Daten fallen auf Verkabelung-Canvas und werden als Element angehängt
    ''' </summary>
    ''' <param name="sender">Sender</param>
    ''' <param name="e">DragEventArgs</param>
    Private Sub PortVerkabelung_Drop(sender As Object, e As DragEventArgs) Handles trvLeftTree.Drop, trvRightTree.Drop
        ' Two cases. Dropping a device replaces this tree's content with that device. Dropping a
        ' connection point from a tree connects it to the point under the cursor.
        Try
            If e.Data.GetDataPresent(GetType(PIDXNode)) Then
                'Bekomme Element von DnD
                Dim Item As PIDXNode = CType(e.Data.GetData(GetType(PIDXNode)), PIDXNode)

                'Hole aus der ID der Anlage alle Interfaces zu der Anlage und erstelle in der IH die Interfaces des Elements
                Dim InterfacesAnlage As DataTable = DBLayerCPS.SelectInterfaceDefinitions(m_ds, Item.PIDXElement.TypeId)

                Dim AktuellerBenutzer As Integer
                AktuellerBenutzer = m_AppSpace.SecurityProvider.ELDATIASecurityProperty.CurrentUser.ID

                If InterfacesAnlage.Rows.Count > 0 Then
                    For Each rowInterface As DataRow In InterfacesAnlage.Rows
                        If Not DBLayerCPS.ExistsInterfaceInstance(m_ds, CType(rowInterface("UID"), Guid), Item.HID) = True Then

                            'Erstelle zu jedem Interface i-Instanzen
                            Dim InterfaceIH As Guid
                            InterfaceIH = DBLayerCPS.CreateInterfaceInstance(m_ds, CType(rowInterface("UID"), Guid), Item.HID, "", CType(rowInterface("Name"), String))

                            'Erstelle zu jedem Interface t-Instanzen
                            Dim CPDefinitions As DataTable = DBLayerCPS.SelectCPDefinitions(m_ds, CType(rowInterface("UID"), Guid))

                            If CPDefinitions.Rows.Count > 0 Then
                                For Each rowCP As DataRow In CPDefinitions.Rows

                                    Dim StartPortNumber As Integer = 1
                                    If Integer.TryParse(InputBox("Geben Sie die erste Portnummer für den Anschlusstyp " & rowCP.Item("DefaultInstanceName") & " ein.", "Portnummer...", "1"), StartPortNumber) Then
                                        'Bei den t-Instanzen ist kein HID festgelegt, auf die t-Instanz muss über das Interface geswitched werden; durch die z-Instanz wird die Verkabelung festgelegt
                                        DBLayerCPS.CreateCPInstances(m_ds, CType(rowCP("UID"), Guid), "", InterfaceIH, CInt(rowCP("Anzahl")), CType(rowCP("DefaultInstanceName"), String), CType(rowCP("TYPE_UID"), Guid), Item.HID, Item.Level + 1, StartPortNumber, CType(If(IsDBNull(rowInterface("Passthrough")) = True, False, rowInterface("Passthrough")), Boolean), AktuellerBenutzer)
                                    End If
                                Next
                            End If
                        End If
                    Next
                End If

                'Erstelle einen ElementNode oder hole ihn bei einem Element, welches standardisiert ist
                Dim eNode As ElementNode
                Dim dr As DataRow = DataElements.SelectFullElement(m_ds, Item.PIDXElement)
                If dr.Table.Columns.Contains("NAME_EXPR") = True Then
                    eNode = New ElementNode(Item.HID, CType(dr("NAME_EXPR"), String), Nothing, Nothing, Item.PIDXElement.TypeId, m_AppSpace, m_ds)
                Else
                    eNode = New ElementNode(Item.HID, Item.PIDXElement.Name, Nothing, Nothing, Item.PIDXElement.TypeId, m_AppSpace, m_ds)
                End If

                ' For a switch, the switch's child elements also get their interfaces and ports.
                ' Ports there start at 1 without a prompt, have Passthrough False and sit two
                ' levels below the switch.
                If eNode.TypeUID = FixedGUIDs.IT_SwitchTypeID Then

                    'Hole nicht standardisierte Elemente, die Verkabelt werden sollen
                    Dim SwitchElement As PIDXEntry
                    SwitchElement = DataElements.SelectElement(m_ds, New HID(eNode.ID), String.Empty)
                    ' Rows with the switch's own HID are filtered out, so the switch's interfaces
                    ' are not handled a second time.
                    Dim drCon() As DataRow = _
                      DataElements.SelectElementsByParent(m_ds, m_AppSpace, String.Empty, False, SwitchElement) _
                        .Select("HID <> '" & SwitchElement.HID.ToString & "'")

                    'Hole aus der ID der Anlage alle Interfaces zu der Anlage und erstelle in der IH die Interfaces des Elements
                    For Each drRow As DataRow In drCon
                        Dim InterfacesAnlageKarte As DataTable = DBLayerCPS.SelectInterfaceDefinitions(m_ds, CType(drRow("TYPE_UID"), Guid))
                        If InterfacesAnlageKarte.Rows.Count > 0 Then
                            For Each rowInterface As DataRow In InterfacesAnlageKarte.Rows
                                If Not DBLayerCPS.ExistsInterfaceInstance(m_ds, CType(rowInterface("UID"), Guid), CType(drRow("HID"), String)) = True Then

                                    'Erstelle zu jedem Interface i-Instanzen
                                    Dim InterfaceIH As Guid
                                    InterfaceIH = DBLayerCPS.CreateInterfaceInstance(m_ds, CType(rowInterface("UID"), Guid), CType(drRow("HID"), String), "", CType(rowInterface("Name"), String))

                                    'Erstelle zu jedem Interface t-Instanzen
                                    Dim CPDefinitions As DataTable = DBLayerCPS.SelectCPDefinitions(m_ds, CType(rowInterface("UID"), Guid))
                                    If CPDefinitions.Rows.Count > 0 Then
                                        For Each rowCP As DataRow In CPDefinitions.Rows
                                            'Bei den t-Instanzen ist kein HID festgelegt, auf die t-Instanz muss über das Interface geswitched werden; durch die z-Instanz wird die Verkabelung festgelegt
                                            DBLayerCPS.CreateCPInstances(m_ds, CType(rowCP("UID"), Guid), "", InterfaceIH, CInt(rowCP("Anzahl")), CType(rowCP("DefaultInstanceName"), String), CType(rowCP("TYPE_UID"), Guid), CType(drRow("HID"), String), SwitchElement.HID.Level + 2, 1, False, AktuellerBenutzer)
                                        Next
                                    End If
                                End If
                            Next
                        End If
                    Next
                End If

                'alles im Baum löschen
                CType(sender, VTreeView).Data.ClearAll()
                'Element des DnD als rootElement fixieren
                CType(sender, VTreeView).Data.AddRootItem(eNode)

                ' CPList is keyed by the TreeData instance. The entry is cleared only when this
                ' tree already has one, so stale point IDs from the previous device do not carry
                ' over.
                If m_ViewModel.CPList.ContainsKey(CType(sender, VTreeView).Data) Then
                    m_ViewModel.CPList(CType(sender, VTreeView).Data).Clear()
                End If

                ' The last argument is 4 for racks, 3 for switches, 2 for 48- and 24-port switch
                ' modules and 0 for everything else, which decides how much detail the tree shows.
                If eNode.TypeUID = FixedGUIDs.IT_SchrankTypeID Then
                    m_ViewModel.BuildTree(eNode, False, CType(sender, VTreeView).Data, 4)
                ElseIf eNode.TypeUID = FixedGUIDs.IT_SwitchTypeID Then
                    m_ViewModel.BuildTree(eNode, False, CType(sender, VTreeView).Data, 3)
                ElseIf eNode.TypeUID = FixedGUIDs.IT_SwitchModul48TypeID OrElse eNode.TypeUID = FixedGUIDs.IT_SwitchModul24TypeID Then
                    m_ViewModel.BuildTree(eNode, False, CType(sender, VTreeView).Data, 2)
                Else
                    m_ViewModel.BuildTree(eNode, False, CType(sender, VTreeView).Data, 0)
                End If

                'Standardisierte Elemente, die keine Instanzen enthalten, werden ausgegraut (Im Falle eines vordefinierten Elements aus Projektliste, bei dem eigentlich (fast) alle Elemente verkabelt werden sollen)
                m_ViewModel.DisableAllStandard(Nothing, eNode)
                m_ViewModel.DisableAllInterfaces(Nothing, eNode)

                ' Aktualisiere containers: ElementNode.Parent.Childs(x) = ElementNode
                CType(sender, VTreeView).Data.UpdateChildren(eNode)
            ElseIf e.Data.GetDataPresent(GetType(ElementNode)) Then
                Dim source As ElementNode = CType(e.Data.GetData(GetType(ElementNode)), ElementNode)
                ' The sender is used as a ListView to find the row under the mouse. -1 means no
                ' row is under it.
                Dim idx As Integer = GetCurrentIndex(AddressOf e.GetPosition, CType(sender, ListView))

                'Bekomme quasi item unter Maus
                Dim Sink As ElementNode = Nothing
                If idx > -1 Then
                    Sink = CType(GetListViewItem(idx, CType(sender, ListView)).Content, ElementNode)
                    ' Only a connection point can be the target. Dropping onto any other row does
                    ' nothing.
                    If Not Sink.ElementType = ElementType.ConnectionPoint Then
                        Sink = Nothing
                    End If
                End If

                ' Dropping a point onto itself is ignored.
                If Sink IsNot Nothing AndAlso source IsNot Nothing AndAlso Sink.ID <> source.ID Then
                    'Überprüfe ob gleiche Medien erzeugt werden können
                    Dim Typefrom As Guid = CType(DBLayerCPS.SelectCPInstance(m_ds, New Guid(source.ID))("DefID"), Guid)
                    Dim TypeTo As Guid = CType(DBLayerCPS.SelectCPInstance(m_ds, New Guid(Sink.ID))("DefID"), Guid)
                    ' Both point definitions must share at least one medium. Otherwise no
                    ' connection is created and no message is shown.
                    Dim drMedien As DataTable = DBLayerCPS.SelectMedienForCP(m_ds, New Guid() {Typefrom, TypeTo})
                    If drMedien.Rows.Count > 0 Then
                        'Verkabeln, wenn noch nicht verkabelt, ebenso wie Ziel und Quelle
                        If DBLayerCPS.IsConnected(m_ds, Sink) = False AndAlso DBLayerCPS.IsConnected(m_ds, source) = False Then
                            ' The first matching medium is taken without asking, unlike the first
                            ' tab, where the dialog chooses it. The target is passed first and the
                            ' dragged point second.
                            DBLayerCPS.CreateConnection(m_ds, New Guid(Sink.ID), New Guid(source.ID), "", CType(m_ViewModel.SelectedSchema("UID"), Guid), drMedien.Rows(0))

                            'Baum aktualisieren
                            If trvLeftTree.Data.Items.Contains(Sink) Then
                                m_ViewModel.BuildTree(Sink, False, trvLeftTree.Data, 1)
                                m_ViewModel.DisableAllInterfaces(Nothing, Sink)
                                trvLeftTree.Data.UpdateChildren(Sink)
                            End If
                            If trvLeftTree.Data.Items.Contains(source) Then
                                m_ViewModel.BuildTree(source, False, trvLeftTree.Data, 1)
                                m_ViewModel.DisableAllInterfaces(Nothing, source)
                                trvLeftTree.Data.UpdateChildren(source)
                            End If
                            If trvRightTree.Data.Items.Contains(Sink) Then
                                m_ViewModel.BuildTree(Sink, False, trvRightTree.Data, 1)
                                m_ViewModel.DisableAllInterfaces(Nothing, Sink)
                                trvRightTree.Data.UpdateChildren(Sink)
                            End If
                            If trvRightTree.Data.Items.Contains(source) Then
                                m_ViewModel.BuildTree(source, False, trvRightTree.Data, 1)
                                m_ViewModel.DisableAllInterfaces(Nothing, source)
                                trvRightTree.Data.UpdateChildren(source)
                            End If
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            ' Only the exception message is shown here, not the stack trace.
            LogHandler.ShowError(GetType(VerkabMain), ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Zeige durch DragDropEffects.Copy an, dass Ziehen möglich ist
    ''' </summary>
    ''' <param name="sender">Sender</param>
    ''' <param name="e">DragEventArgs</param>
    Private Sub PortVerkabelung_DragOver(sender As Object, e As DragEventArgs)
        ' Attached in VerkabMain_Loaded, not in XAML. Connection points may be dropped; other
        ' ElementNode types are refused.
        Try
            If e.Data.GetDataPresent(GetType(PIDXNode)) Then
                e.Effects = DragDropEffects.Copy
            ElseIf e.Data.GetDataPresent(GetType(ElementNode)) Then
                'Nur verbinden, wenn CP
                Dim source As ElementNode = CType(e.Data.GetData(GetType(ElementNode)), ElementNode)
                If source.ElementType = ElementType.ConnectionPoint Then
                    e.Effects = DragDropEffects.Copy
                Else
                    e.Effects = DragDropEffects.None
                End If
            Else
                e.Effects = DragDropEffects.None
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Manage enabled/disabled state of disconnect menuitem
    ''' </summary>
    ''' <param name="sender">sender</param>
    ''' <param name="e">SelectionChangedEventArgs</param>
    Private Sub PortVerkabelung_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        ' Both menu items are recalculated on every selection change in either tree. They are
        ' enabled only when a cable (Medium) node is selected.
        cmnuDisconnectLeft.IsEnabled = False
        If trvLeftTree.SelectedItem IsNot Nothing AndAlso TypeOf (trvLeftTree.SelectedItem) Is ElementNode AndAlso DirectCast(trvLeftTree.SelectedItem, ElementNode).ElementType = ElementType.Medium Then
            cmnuDisconnectLeft.IsEnabled = True
        End If
        cmnuDisconnectRight.IsEnabled = False
        If trvRightTree.SelectedItem IsNot Nothing AndAlso TypeOf (trvRightTree.SelectedItem) Is ElementNode AndAlso DirectCast(trvRightTree.SelectedItem, ElementNode).ElementType = ElementType.Medium Then
            cmnuDisconnectRight.IsEnabled = True
        End If
    End Sub

    ''' <summary>
    ''' Linear scan that returns the first row whose bounds contain the mouse. Rows without a
    ''' container are skipped, and -1 is returned when nothing matches.
    ''' </summary>
    Private Function GetCurrentIndex(getPosition As GetPositionDelegate, lst As ListView) As Integer
        Dim index As Integer = -1
        For i As Integer = 0 To lst.Items.Count - 1
            Dim item As ListViewItem = GetListViewItem(i, lst)
            If item IsNot Nothing AndAlso IsMouseOverTarget(item, getPosition) Then
                index = i
                Exit For
            End If
        Next
        Return index
    End Function

    ''' <summary>
    ''' Wenn der Punkt im Sichtfeld ist
    ''' </summary>
    ''' <param name="target">Wo</param>
    ''' <param name="getPosition">Position</param>
    ''' <returns>Boolean</returns>
    Private Function IsMouseOverTarget(target As Visual, getPosition As GetPositionDelegate) As Boolean
        ' The bounds and the mouse position are both relative to the target, so no coordinate
        ' transform is needed. GetDescendantBounds includes children drawn outside the row.
        Dim bounds As Rect = VisualTreeHelper.GetDescendantBounds(target)
        Dim mousePos As Point = getPosition(CType(target, IInputElement))
        Return bounds.Contains(mousePos)
    End Function

    ''' <summary>
    ''' Bekomme ListViewItem/Contailer
    ''' </summary>
    ''' <param name="index">Stelle</param>
    ''' <param name="lst">ListView</param>
    ''' <returns>ListViewItem</returns>
    Private Function GetListViewItem(index As Integer, lst As ListView) As ListViewItem
        ' Until the containers are generated, every index yields Nothing, so GetCurrentIndex
        ' returns -1.
        If lst.ItemContainerGenerator.Status <> System.Windows.Controls.Primitives.GeneratorStatus.ContainersGenerated Then Return Nothing
        Return TryCast(lst.ItemContainerGenerator.ContainerFromIndex(index), ListViewItem)
    End Function

    ''' <summary>
    ''' clear the data
    ''' </summary>
    ''' <param name="sender">Sender</param>
    ''' <param name="e">Eventargs</param>
    Private Sub cmdClear_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        m_ViewModel.ClearData()
    End Sub

#End Region

    ''' <summary>
    ''' Load the connection for the selected schema
    ''' </summary>
    ''' <param name="sender">Sender</param>
    ''' <param name="e">Eventargs</param>
    Private Sub cmbViews_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)

    End Sub

    Private Sub VerkabMain_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded

        ' Both trees become drag sources for ElementNode and PIDXNode with a copy effect. Their
        ' Drop handler comes from the Handles clause.
        DragDropHandler.Register(trvLeftTree, Selector.SelectedItemProperty, True, DragDropEffects.Copy, GetType(ElementNode), GetType(PIDXNode))
        DragDropHandler.Register(trvRightTree, Selector.SelectedItemProperty, True, DragDropEffects.Copy, GetType(ElementNode), GetType(PIDXNode))

        AddHandler trvLeftTree.DragOver, AddressOf PortVerkabelung_DragOver
        AddHandler trvRightTree.DragOver, AddressOf PortVerkabelung_DragOver

        AddHandler trvLeftTree.SelectionChanged, AddressOf PortVerkabelung_SelectionChanged
        AddHandler trvRightTree.SelectionChanged, AddressOf PortVerkabelung_SelectionChanged
    End Sub

    ''' <summary>
    ''' Disconnect the left element branch
    ''' </summary>
    ''' <param name="sender">Sender</param>
    ''' <param name="e">Eventargs</param>
    Private Sub DisconnectLeft_Click(sender As Object, e As RoutedEventArgs)
        Disconnect(trvLeftTree, DirectCast(trvLeftTree.SelectedItem, ElementNode))
    End Sub

    ''' <summary>
    ''' Disconnect the right element branch
    ''' </summary>
    ''' <param name="sender">sender</param>
    ''' <param name="e">Eventargs</param>
    Private Sub DisconnectRight_Click(sender As Object, e As RoutedEventArgs)
        Disconnect(trvRightTree, DirectCast(trvRightTree.SelectedItem, ElementNode))
    End Sub

    ''' <summary>
    ''' Disconnect a certain physical and logical connection
    ''' </summary>
    ''' <param name="TreeView">The Tree that contains the connection to disconnect</param>
    ''' <param name="Element">The element that is connected</param>
    Private Sub Disconnect(ByVal TreeView As VTreeView, ByVal Element As ElementNode)
        ' Starts empty so that a non-cable element skips everything below.
        Dim DeletedCPInstancesElements As New List(Of Guid)

        If Element.ElementType = ElementType.Medium Then
            'If a connection wants to be deleted, the partner of the connection will be disconnected
            DeletedCPInstancesElements = DBLayerCPS.DeleteConnection(m_ds, New Guid(Element.ID))
        End If

        ' DeleteConnection returning Nothing or an empty list leaves both trees untouched.
        If DeletedCPInstancesElements IsNot Nothing AndAlso DeletedCPInstancesElements.Count > 0 Then
            For Each CPId As Guid In DeletedCPInstancesElements
                ' The freed IDs are removed from every tree's list, not only from this tree's.
                ' List.Remove drops one occurrence of each ID per list.
                For Each CPs As List(Of Guid) In m_ViewModel.CPList.Values
                    CPs.Remove(CPId)
                Next
            Next

            Dim ParentElement As ElementNode = m_ViewModel.GetParentElement(Element)
            Dim DisconnectedCPs As List(Of ElementNode) = m_ViewModel.GetDisconnectedCPs(DeletedCPInstancesElements, ParentElement)

            'Disable unconnected CPs; for non- standardized children of the connection point, the check is done in the #BuildChildrenTree(ElementNode As ElementNode) method
            For Each DisconnectedCP As ElementNode In DisconnectedCPs
                ' Each freed point is rebuilt with level 0, and its disabled states are applied
                ' again before the containers are refreshed.
                m_ViewModel.BuildTree(DisconnectedCP, False, TreeView.Data, 0)
                m_ViewModel.DisableAllStandard(Nothing, DisconnectedCP)
                m_ViewModel.DisableAllInterfaces(Nothing, DisconnectedCP)
                TreeView.Data.UpdateChildren(DisconnectedCP)
            Next

            'Empty other tree
            Dim OtherTree As VTreeView
            ' The other tree may show the partner side of the removed connection, so it is rebuilt
            ' from its root.
            If TreeView Is trvLeftTree Then
                OtherTree = Me.trvRightTree
            Else
                OtherTree = Me.trvLeftTree
            End If

            'Empty other tree completely
            If OtherTree.Data.Items.Count > 0 Then
                ' Items(0) is treated as the root, matching the single AddRootItem call after
                ' ClearAll in PortVerkabelung_Drop.
                m_ViewModel.CPList(OtherTree.Data).Clear()

                m_ViewModel.BuildTree(CType(OtherTree.Data.Items(0), ElementNode), False, OtherTree.Data, 0)
                m_ViewModel.DisableAllStandard(OtherTree.Data, Nothing)
                m_ViewModel.DisableAllInterfaces(OtherTree.Data, Nothing)
                OtherTree.Data.UpdateChildren(OtherTree.Data.Items(0))
            End If

            ' Expanded so the rebuilt connection points are visible right away.
            ParentElement.IsExpanded = True
        End If
    End Sub

End Class
