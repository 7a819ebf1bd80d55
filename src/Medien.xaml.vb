' Code-behind for a view with the dgMedien and dgCP grids, bound to a MedienViewModel resolved
' from the Unity container. It hides the key columns, turns the edit column into a combo box of
' edits with a "(keine)" entry, and stores each committed medium row through
' DBLayerCPS.UpdateMedium. When a context menu opens, it re-queries the matching command so the
' menu items reflect the current selection.
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.ModuleLayers.CPS
Imports TORTERIO
Imports TORTERIO.XMLStructure
Imports Unity
Imports System.Windows.Controls

Public Class Medien

    ' ViewModel
    Private m_ViewModel As MedienViewModel

    ' Container für das Auflösen des ViewModel und weiterer Dialoge
    Private m_Container As IUnityContainer

    ' Die Datasource aus dem PlugIn
    Private m_ds As XMLStructure.TORTERIODataSource

    Public Sub New(container As IUnityContainer, ds As TORTERIODataSource)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        m_Container = container
        m_ds = ds
        ' Resolving through the container lets Unity supply the view model's constructor
        ' arguments.
        m_ViewModel = m_Container.Resolve(Of MedienViewModel)()
        DataContext = m_ViewModel

    End Sub

    Private Sub dgMedien_AutoGeneratingColumn(sender As Object, e As DataGridAutoGeneratingColumnEventArgs) Handles dgMedien.AutoGeneratingColumn

        ' Property names are lowercased, so id_old and uid are hidden whatever their casing.
        If e.PropertyName.ToLower = "id_old" OrElse e.PropertyName.ToLower = "uid" Then
            e.Cancel = True
        End If

        ' Bearbeitung als Combo Box
        If e.PropertyName.ToLower = "edit_id" Then

            Dim col As New DataGridComboBoxColumn
            Dim dt = DataTypes.SelectAllEdits(m_ds)
            ' An extra first row with a DBNull EDIT_UID lets the user clear the assignment;
            ' choosing it writes DBNull back to the medium row.
            Dim r = dt.NewRow()
            r("EDIT_UID") = DBNull.Value
            r("Name") = "(keine)"
            dt.Rows.InsertAt(r, 0)
            col.ItemsSource = dt.DefaultView
            col.DisplayMemberPath = "NAME"
            col.SelectedValuePath = "EDIT_UID"
            ' Two-way binding writes the chosen EDIT_UID into the row's Edit_UID column, which
            ' RowEditEnding then stores.
            Dim b = New System.Windows.Data.Binding("Edit_UID")
            b.Mode = System.Windows.Data.BindingMode.TwoWay
            col.SelectedValueBinding = b
            col.Header = "Bearbeitung"
            e.Column = col

        End If

    End Sub

    Private Sub dgMedien_RowEditEnding(sender As Object, e As DataGridRowEditEndingEventArgs) Handles dgMedien.RowEditEnding

        ' Cancelled edits are neither stored nor reloaded.
        If e.EditAction = DataGridEditAction.Cancel Then Exit Sub
        Try
            ' Saves the finished row, then reloads so the grid shows the stored state. Failures are
            ' shown to the user and not rethrown.
            DBLayerCPS.UpdateMedium(m_ds, e.Row.Item)
            m_ViewModel.LoadMedien()
        Catch ex As Exception
            LogHandler.ShowError(GetType(Medien), "Fehler beim Speichern des Mediums.", ex)
        End Try

    End Sub

    Private Sub Medien_ContextMenu_Opened(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Delete availability depends on the current selection, so it is re-queried each time the
        ' menu opens.
        m_ViewModel.CommandDeleteMedium.RaiseCanExecuteChanged()

    End Sub

    Private Sub CP_ContextMenu_Opened(sender As Object, e As System.Windows.RoutedEventArgs)
        m_ViewModel.CommandCPUnassign.RaiseCanExecuteChanged()

    End Sub

    Private Sub dgCP_AutoGeneratingColumn(sender As Object, e As DataGridAutoGeneratingColumnEventArgs) Handles dgCP.AutoGeneratingColumn

        If e.PropertyName.ToLower = "id_old" OrElse e.PropertyName.ToLower = "uid" Then
            e.Cancel = True
        End If

    End Sub

    ' Enter heißt in die Bearbeitungsreihenfolge springen
    Private Sub dgMedien_PreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)

        ' Marking Return as handled in the preview phase keeps the grid from acting on it.
        If e.Key = System.Windows.Input.Key.Return Then
            e.Handled = True
        End If

    End Sub

    Private Sub dgMedien_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)

    End Sub


End Class
