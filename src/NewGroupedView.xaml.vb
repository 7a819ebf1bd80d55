' Lets the user define and save a grouped view of one object type's elements. On load, a tree of
' object type groups is filled, with a general group first. Choosing a type there lists its fields
' in a second tree, and the filter box hides nodes that do not match. OK loads the type's element
' rows, collects the distinct values of each selected field, builds a nested tree with one level
' per field and the elements as leaves, and stores it as a new view. The OK steps share
' m_Elements, m_Groups and m_RootNodes and must run in that order.
Imports System.Windows
Imports System.Windows.Controls
Imports TORRANOR.Framework.Core
Imports TORTERIO
Imports TORTERIO.Wpf.Controls.VTreeView

''' <summary>
''' Interaktionslogik für NewGroupedView.xaml
''' </summary>
Partial Public Class NewGroupedView
    Inherits Window

    Private m_ds As TORTERIO.XMLStructure.TORTERIODataSource
    Private m_AppSpace As ApplicationSpace

    ''' <summary>
    ''' Holds Guid.Empty until SaveView has stored a view, for example after Cancel.
    ''' </summary>
    Public ReadOnly Property ViewID As Guid
        Get
            Return m_ViewID
        End Get
    End Property
    ''' <summary>
    ''' The top-level group nodes built by BuildTree for the first selected field; cmdOK recreates
    ''' this list each time.
    ''' </summary>
    Private m_RootNodes As List(Of TORRANOR.Framework.Core.Domain.CPS.DependencyTreeNode)

    Public Sub New(ds As TORTERIO.XMLStructure.TORTERIODataSource, appSpace As ApplicationSpace)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        m_ds = ds
        m_AppSpace = appSpace
        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

    ''' <summary>
    ''' UpdateLayout forces a layout pass so ActualWidth and ActualHeight are set; without a parent,
    ''' the window then fixes that measured size as its explicit size.
    ''' </summary>
    Private Sub NewGroupedView_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Me.LoadObjectTypeRootGroups()
        Me.UpdateLayout()
        If Me.Parent Is Nothing Then
            Me.Width = Me.ActualWidth
            Me.Height = Me.ActualHeight
        End If
    End Sub

    Private Sub LoadObjectTypeRootGroups()
        Dim rootGroupNodes As List(Of ObjectTypeGroupNode) = (From group In Me.m_AppSpace.RootGroups.Values Select New ObjectTypeGroupNode(group, False, Nothing)).OrderBy(Function(groupNode) groupNode.Name).ToList

        ' Collects every type without a GroupId, sorted by name, under an extra group with
        ' Guid.Empty as its id.
        Dim generalGroup As New ObjectTypeGroup(Guid.Empty, "(Allgemein)", "", "", Nothing)
        For Each type In (From t In Me.m_AppSpace.ObjectTypes.Values Where Not t.GroupId.HasValue Select t).OrderBy(Function(t) t.Name)
            generalGroup.Types.Add(type.TypeId, type)
        Next
        Dim generalGroupNode As New ObjectTypeGroupNode(generalGroup, False, Nothing)

        ' Inserted after sorting so the general group always comes first.
        rootGroupNodes.Insert(0, generalGroupNode)

        ' Cleared first so that Reload replaces the tree instead of appending to it.
        trvObjectCreation.Data.ClearAll()
        trvObjectCreation.Data.AddRootItems(rootGroupNodes.ToArray)
    End Sub

    Private Sub cmdReload_Click(sender As Object, e As RoutedEventArgs)
        Try
            Me.LoadObjectTypeRootGroups()
        Catch ex As Exception
            LogHandler.ShowError(GetType(NewGroupedView), "Fehler beim neuladen der Elementvorlagen.", ex)
        End Try
    End Sub

    Private Sub txtFilter_TextChanged(sender As Object, e As TextChangedEventArgs)
        ' Both the filter and the node names are lowercased, so matching ignores case.
        For Each Node As TreeNode In Me.trvObjectCreation.Data.Items
            Me.Filter(Node, Me.txtFilter.Text.ToLower)
        Next
    End Sub

    ''' <summary>
    ''' Recursive. An empty filter shows every node. Otherwise a node stays visible if its own name
    ''' contains the text or any descendant does. All children are visited, so each one gets its own
    ''' visibility. For example, with "lab", a group "Misc" with the child "Labor" stays visible
    ''' because of that child.
    ''' </summary>
    Function Filter(Node As TreeNode, FilterText As String) As Boolean
        If FilterText = String.Empty Then
            Node.Visibility = Visibility.Visible
            If Node.HasChildren Then
                For Each subNode In Node.Children
                    Filter(subNode, FilterText)
                Next
            End If
            Return True
        Else
            Node.Visibility = If(Node.Name.ToLower.Contains(FilterText), Visibility.Visible, Visibility.Collapsed)
            If Node.Children.Count > 0 Then
                For Each subNode In Node.Children
                    If Filter(subNode, FilterText) Then
                        Node.Visibility = Visibility.Visible
                    End If
                Next
            End If
            Return Node.Visibility = Visibility.Visible
        End If
    End Function

    ''' <summary>
    ''' Compares the current filter text, ignoring case, with the group name, then its types, then
    ''' its child groups recursively, and returns True at the first hit.
    ''' </summary>
    Private Function GroupContainsText(Group As ObjectTypeGroup) As Boolean
        If Group.Name.ToLower.Contains(Me.txtFilter.Text.ToLower) Then
            Return True
        Else
            For Each type In Group.Types.Values
                If type.Name.ToLower.Contains(Me.txtFilter.Text.ToLower) Then
                    Return True
                End If
            Next
            For Each SubGroup In Group.ChildGroups.Values
                If GroupContainsText(SubGroup) Then
                    Return True
                End If
            Next

            Return False
        End If
    End Function

    ''' <summary>
    ''' Element rows of the selected type. BuildTree reads the HID, NAME and TYPE_UID columns from
    ''' them, and GetGroups reads one column per selected field ID.
    ''' </summary>
    Private m_Elements As DataTable

    ''' <summary>
    ''' Set only when a type node is selected, otherwise Nothing. cmdOK reads it and depends on OK
    ''' being enabled only after fields of a selected type were chosen.
    ''' </summary>
    Private m_SelectedObjectType As TORRANOR.Framework.Core.ObjectTypeNode


    Private m_ViewID As Guid

    Private Sub cmdOK_Click(sender As Object, e As RoutedEventArgs)
        ' The rows must be loaded before GetGroups reads them. m_RootNodes is reset before
        ' BuildTree adds to it, and SaveView runs only once the tree is complete.
        Me.m_Elements = TORRANOR.Framework.Core.DataElements.SelectAllFullElements(Me.m_ds, Me.m_AppSpace, Me.m_SelectedObjectType.Type.TypeId)

        Me.GetGroups()
        Me.m_RootNodes = New List(Of TORRANOR.Framework.Core.Domain.CPS.DependencyTreeNode)()
        Me.BuildTree(0, Nothing)

        Me.SaveView()

        Me.Close()
    End Sub

    ''' <summary>
    ''' Maps each selected field ID to its distinct values. BuildTree uses the key at position n as
    ''' tree level n.
    ''' </summary>
    Private m_Groups As Dictionary(Of String, List(Of String))

    Private Sub GetGroups()
        Me.m_Groups = New Dictionary(Of String, List(Of String))

        ' Each selected field collects its distinct values, as text, in the order they first appear
        ' in the rows. These values become the groups at that level; DBNull gives an empty value.
        For Each SelectedField As TORRANOR.Framework.Core.Domain.CPS.DependencyTreeNode In Me.trvFields.SelectedItems
            ' If a field appears twice, it keeps a single key, and Contains stops its values from
            ' being added twice.
            If Not Me.m_Groups.ContainsKey(SelectedField.ID) Then
                Me.m_Groups.Add(SelectedField.ID, New List(Of String))
            End If

            For Each Row As DataRow In Me.m_Elements.Rows
                If Not Me.m_Groups(SelectedField.ID).Contains(Row(SelectedField.ID).ToString) Then
                    Me.m_Groups(SelectedField.ID).Add(Row(SelectedField.ID).ToString)
                End If
            Next
        Next

    End Sub

    ''' <summary>
    ''' Builds one tree level per field. Past the last level, it adds one leaf per element row that
    ''' matches the group path. For the fields Status and City with the values "Open" and "Berlin",
    ''' the root ID is "Open" and the child ID is "Open-Berlin" with the NodeType "GROUP_City".
    ''' GetRowFilterForGroup later reads the field back from that NodeType.
    ''' </summary>
    Private Sub BuildTree(Index As Integer, Parent As TORRANOR.Framework.Core.Domain.CPS.DependencyTreeNode)
        If Index < Me.m_Groups.Keys.Count Then

            For Each Value In Me.m_Groups(Me.m_Groups.Keys(Index))
                Dim Node As TORRANOR.Framework.Core.Domain.CPS.DependencyTreeNode
                If Parent Is Nothing Then
                    Node = New TORRANOR.Framework.Core.Domain.CPS.DependencyTreeNode(Value, Value, Parent, Me.m_AppSpace, Me.m_ds, "GROUP_" & Me.m_Groups.Keys(Index))
                Else
                    Node = New TORRANOR.Framework.Core.Domain.CPS.DependencyTreeNode(Parent.ID & "-" & Value, Value, Parent, Me.m_AppSpace, Me.m_ds, "GROUP_" & Me.m_Groups.Keys(Index))
                End If
                ' The node is filled before it is attached, so HasChildren shows whether any rows
                ' fell under it.
                BuildTree(Index + 1, Node)
                If Parent Is Nothing Then
                    Me.m_RootNodes.Add(Node)
                Else
                    ' Nested groups without rows are dropped, but root groups are always kept.
                    If Node.HasChildren Then
                        Parent.Children.Add(Node)
                    End If
                End If
            Next
        Else
            For Each Row As DataRow In Me.m_Elements.Select(Me.GetRowFilterForGroup(Parent))
                ' Leaves take HID as their ID and NAME as their label, and their NodeType is
                ' "PIDX_" plus TYPE_UID.
                Dim Node As New TORRANOR.Framework.Core.Domain.CPS.DependencyTreeNode(CStr(Row.Item("HID")), CStr(Row.Item("NAME")), Parent, Me.m_AppSpace, Me.m_ds, CStr("PIDX_" & Row.Item("TYPE_UID")))
                Parent.Children.Add(Node)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Walks from the given group node to the root and adds one condition per level. Each field is
    ''' compared as text, DBNull as an empty value, as GetGroups reads it: for the value "B" under
    ''' "A", F2 as text = 'B' AND F1 as text = 'A'. Requires at least one group node, because the
    ''' trailing " AND " (five characters) is cut off.
    ''' </summary>
    Private Function GetRowFilterForGroup(Node As TORRANOR.Framework.Core.Domain.CPS.DependencyTreeNode) As String
        Dim RowFilter As String = String.Empty

        While Node IsNot Nothing
            ' Only the first underscore is split off, so a field ID that contains underscores
            ' stays whole. Apostrophes in the value are doubled to fit inside the quoted literal.
            RowFilter &= "ISNULL(Convert(" & Node.NodeType.Substring(Node.NodeType.IndexOf("_"c) + 1) & ", 'System.String'), '')='" & Node.Name.Replace("'", "''") & "' AND "
            Node = Node.Parent
        End While

        Return RowFilter.Substring(0, RowFilter.Length - 5)
    End Function

    Private Sub SaveView()
        ' The new view's ID is stored before any node is saved, because every connection refers to
        ' it.
        Me.m_ViewID = TORRANOR.Framework.Core.ModuleLayers.CPS.DBLayerCPS.InsertView(Me.m_ds, Me.txtName.Text)
        For Each Node In Me.m_RootNodes
            Me.SaveNode(Node)
        Next
    End Sub

    ''' <summary>
    ''' Saves the connection from the parent to the node before it recurses, so parents are always
    ''' written before their children. Root nodes pass Nothing as the parent.
    ''' </summary>
    Private Sub SaveNode(Node As TORRANOR.Framework.Core.Domain.CPS.DependencyTreeNode)

        TORRANOR.Framework.Core.ModuleLayers.CPS.DBLayerCPS.AddConnection(Me.m_ds, Me.m_ViewID, Node.Parent, Node)

        For Each ChildNode In Node.Children
            SaveNode(ChildNode)
        Next
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

    Private Sub trvObjectCreation_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Cleared on every change, so fields of a previous type never remain.
        Me.trvFields.Data.ClearAll()
        If TypeOf Me.trvObjectCreation.SelectedItem Is ObjectTypeNode Then
            Dim typeNode As ObjectTypeNode = Me.trvObjectCreation.SelectedItem
            Me.m_SelectedObjectType = typeNode
            If typeNode.Type.HasFields Then
                For Each field As KeyValuePair(Of String, TORRANOR.Framework.Core.ObjectTypeFieldDefinition) In typeNode.Type.Fields
                    ' Field nodes use the field's Name as their ID, and GetGroups uses that ID as
                    ' the column name in the element rows.
                    Dim FieldNode As New TORRANOR.Framework.Core.Domain.CPS.DependencyTreeNode(field.Value.Name, field.Value.DisplayName, Nothing, Me.m_AppSpace, Me.m_ds, String.Empty)
                    Me.trvFields.Data.AddRootItem(FieldNode)
                Next
            End If
        Else
            Me.m_SelectedObjectType = Nothing
        End If
        ' OK is disabled because the previous field selection was cleared.
        cmdOK.IsEnabled = False
    End Sub

    Private Sub trvFields_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' OK is enabled only while at least one field is selected and a name is entered.
        cmdOK.IsEnabled = Me.trvFields.SelectedItems.Count > 0 AndAlso (Me.txtName.Text <> String.Empty)
    End Sub

    Private Sub txtName_TextChanged(sender As Object, e As TextChangedEventArgs)
        ' Uses the same rule as the field selection, so entering the name can enable OK after
        ' fields were chosen.
        cmdOK.IsEnabled = Me.trvFields.SelectedItems.Count > 0 AndAlso (Me.txtName.Text <> String.Empty)
    End Sub
End Class
