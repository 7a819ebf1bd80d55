' Code-behind for a user control that edits connection points in one grid and shows media in a
' second grid. The constructor resolves a ConnectionPointsViewModel from the Unity container and
' sets it as DataContext, so the grids bind to its data. The column-generation handler hides key
' columns, renames one and swaps the edit column for a combo box. Each committed row is written
' back through DBLayerCPS. The context-menu handlers re-query the view model's commands when a
' menu opens.
Imports TORTERIO
Imports TORTERIO.XMLStructure
Imports System.Windows.Controls
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.ModuleLayers.CPS
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports Unity

''' <summary>
''' Interaction logic for ConnectionPoints.xaml
''' </summary>
Partial Public Class ConnectionPoints
    Inherits System.Windows.Controls.UserControl

    Private m_ViewModel As ConnectionPointsViewModel
    Private m_Container As IUnityContainer
    ''' <summary>
    ''' Data source and application space are kept for saving rows and filling the edit combo box.
    ''' </summary>
    Private m_ds As TORTERIODataSource
    Private m_AppSpace As ApplicationSpace

    Public Sub New(ByVal container As IUnityContainer, ByVal ds As TORTERIODataSource, ByVal appSpace As ApplicationSpace)
        ' This call is required by the designer.
        Me.InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.m_Container = container
        Me.m_ds = ds
        Me.m_AppSpace = appSpace

        ' The container decides whether this view model instance is shared or new.
        Me.m_ViewModel = container.Resolve(Of ConnectionPointsViewModel)()

        Me.DataContext = m_ViewModel
    End Sub

#Region "Verbindungspunkte"
    Private Sub dgCP_AutoGeneratingColumn(ByVal sender As Object, ByVal e As System.Windows.Controls.DataGridAutoGeneratingColumnEventArgs) Handles dgCP.AutoGeneratingColumn
        ' Names are compared in lower case, so matching ignores case; cancelling the event leaves
        ' the column out of the grid.
        If e.PropertyName.ToLower = "id_old" _
            OrElse e.PropertyName.ToLower = "typeid" _
            OrElse e.PropertyName.ToLower = "uid" _
            OrElse e.PropertyName.ToLower = "type_uid" _
            OrElse e.PropertyName.ToLower = "edit_id" Then
            e.Cancel = True
        End If

        If TypeOf e.Column Is DataGridCheckBoxColumn Then
            ' Sets the default on the DataTable column behind the view, so rows added in the grid
            ' start checked.
            m_ViewModel.ConnectionPoints.Table.Columns(e.PropertyName).DefaultValue = True
        End If

        If e.PropertyName.ToLower = "defaultinstancename" Then
            e.Column.Header = "Prefix"
        End If

        If e.PropertyName.ToLower = "edit_uid" Then
            ' Replaces the raw EDIT_UID column with a combo box listing all edits from the data
            ' source.
            Dim cbc As New DataGridComboBoxColumn

            Dim dt As DataTable = DataTypes.SelectAllEdits(m_ds)
            ' An extra first entry with a DBNull EDIT_UID lets the user clear the assignment;
            ' picking it writes DBNull back to the row.
            Dim newRow As DataRow = dt.NewRow
            newRow.Item("EDIT_UID") = DBNull.Value
            newRow.Item("Name") = "(keine)"
            dt.Rows.InsertAt(newRow, 0)
            cbc.ItemsSource = dt.DefaultView

            cbc.DisplayMemberPath = "NAME"
            cbc.SelectedValuePath = "EDIT_UID"

            ' The TwoWay binding writes the selected EDIT_UID back into the row being edited.
            Dim b As New System.Windows.Data.Binding("EDIT_UID")
            b.Mode = System.Windows.Data.BindingMode.TwoWay
            cbc.SelectedValueBinding = b
            cbc.Header = "Bearbeitung"

            e.Column = cbc

        End If

    End Sub

    ''' <summary>
    ''' Each finished row is saved at once and the list reloaded from storage; a row edit cancelled
    ''' with Escape saves nothing. A failed save is only reported; the row edit is not cancelled.
    ''' </summary>
    Private Sub dgCP_RowEditEnding(ByVal sender As Object, ByVal e As DataGridRowEditEndingEventArgs) Handles dgCP.RowEditEnding
        If e.EditAction = DataGridEditAction.Cancel Then Exit Sub
        Try
            DBLayerCPS.UpdateConnectionPoint(m_ds, e.Row.Item, m_AppSpace)
            m_ViewModel.LoadConnectionPoints()
        Catch ex As Exception
            LogHandler.ShowError(GetType(ConnectionPoints), "Fehler beim Speichern des Verbindungspunktes.", ex)
        End Try
    End Sub


    ''' <summary>
    ''' Re-queries CanExecute when the menu opens, so the unassign item matches the current
    ''' selection.
    ''' </summary>
    Private Sub Medien_ContextMenu_Opened(ByVal sender As System.Object, ByVal e As RoutedEventArgs)
        m_ViewModel.CommandMediumUnassign.RaiseCanExecuteChanged()
    End Sub

#End Region

    Private Sub CP_ContextMenu_Opened(ByVal sender As System.Object, ByVal e As RoutedEventArgs)
        Me.m_ViewModel.CommandDeleteCP.RaiseCanExecuteChanged()
    End Sub


    Private Sub dgMedien_AutoGeneratingColumn(ByVal sender As Object, ByVal e As DataGridAutoGeneratingColumnEventArgs) Handles dgMedien.AutoGeneratingColumn
        If e.PropertyName.ToLower = "id" _
            OrElse e.PropertyName.ToLower = "uid" Then
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' Marking Enter handled in the preview phase stops the DataGrid from running its own Enter
    ''' handling.
    ''' </summary>
    Private Sub dgCP_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        If e.Key = Key.Enter Then
            e.Handled = True
        End If
    End Sub

End Class
