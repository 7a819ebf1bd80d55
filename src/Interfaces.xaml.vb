' Code-behind for a user control that manages interfaces, their connection-point assignments and
' their element-type assignments in three grids bound to an InterfacesViewModel. The view model is
' resolved from the Unity container. Row edits are saved through DBLayerCPS as each row is
' committed. An assignment edit is refused when it lowers Anzahl or changes Last while connection
' points are still connected; the message names each such point with its parent. Interface edits
' record the old Name and Beschreibung when editing starts and pass them to the update together
' with the edited row.
Imports System.Windows.Controls
Imports TORTERIO
Imports TORTERIO.XMLStructure
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.ModuleLayers.CPS
Imports TORRANOR.Framework.Core.ModuleLayers.MainFileSpace
Imports System.ComponentModel
Imports TORRANOR.Framework.Core.PlanFileSpace
Imports PlugInLib
Imports System.Windows
Imports System.Windows.Input
Imports Unity

''' <summary>
''' Interaction logic for Interfaces.xaml
''' </summary>
Partial Public Class Interfaces
    Inherits System.Windows.Controls.UserControl

    Private m_ViewModel As InterfacesViewModel
    Private m_Container As IUnityContainer
    Private m_ds As TORTERIODataSource
    ''' <summary>
    ''' Reentrancy flag: while a connection-point row is being checked and saved, a nested
    ''' RowEditEnding returns at once.
    ''' </summary>
    Private m_RowEditEnding As Boolean = False

    ''' <summary>
    ''' Name and Beschreibung of the interface row as they were before its current edit began;
    ''' cleared at each row end.
    ''' </summary>
    Private m_IFoldName As Object
    Private m_IFoldBeschr As Object

    Public Sub New(ByVal container As IUnityContainer, ByVal ds As TORTERIODataSource)

        ' This call is required by the designer.
        Me.InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.m_Container = container
        Me.m_ds = ds

        Me.m_ViewModel = container.Resolve(Of InterfacesViewModel)()

        Me.DataContext = m_ViewModel
    End Sub

    Private Sub dgCP_AutoGeneratingColumn(ByVal sender As Object, ByVal e As System.Windows.Controls.DataGridAutoGeneratingColumnEventArgs) Handles dgCP.AutoGeneratingColumn
        ' Only Anzahl and Last stay editable; every other generated column is read-only.
        If e.PropertyName.ToLower <> "anzahl" _
            AndAlso e.PropertyName.ToLower <> "last" Then
            e.Column.IsReadOnly = True
        End If
        If e.PropertyName.ToLower = "interface_id_old" _
            OrElse e.PropertyName.ToLower = "cp_id_old" _
            OrElse e.PropertyName.ToLower = "typeid" _
            OrElse e.PropertyName.ToLower = "id_old" _
            OrElse e.PropertyName.ToLower = "interface_uid" _
            OrElse e.PropertyName.ToLower = "cp_uid" _
            OrElse e.PropertyName.ToLower = "type_uid" _
            OrElse e.PropertyName.ToLower = "uid" Then
            e.Cancel = True
        End If

        If e.PropertyName.ToLower = "defaultinstancename" Then
            e.Column.Header = "Prefix"
        End If
        
    End Sub

    Private Sub dgCP_CellEditEnding(sender As Object, e As DataGridCellEditEndingEventArgs) Handles dgCP.CellEditEnding
    End Sub

    Private Sub dgCP_RowEditEnding(ByVal sender As Object, ByVal e As System.Windows.Controls.DataGridRowEditEndingEventArgs) Handles dgCP.RowEditEnding
        ' Skips nested calls and edits cancelled by the user.
        If m_RowEditEnding OrElse e.EditAction = DataGridEditAction.Cancel Then Exit Sub

        m_RowEditEnding = True
        Try

            ' The stored assignment supplies the old values that the edited row is compared
            ' against.
            Dim existing As DataRow = DBLayerCPS.SelectCPAssign(m_ds, e.Row.Item)

            With CType(e.Row.Item, DataRowView)
                Dim msg As String = ""
                ' Val reads the leading number of the text and gives 0 for text that is not a
                ' number. A stored 4 edited to 2 is checked; raising the count is never checked.
                If Val(.Item("Anzahl").ToString) < Val(existing("Anzahl").ToString) Then
                    ' The new count is passed on; a non-numeric Anzahl makes the Integer
                    ' conversion throw, and the catch below reports it.
                    Dim maxConnectedCPs As List(Of PIDXEntry) = DBLayerCPS.SelectMaxConnectedCPs(m_ds, m_Container.Resolve(Of ApplicationSpace), CType(e.Row.Item, DataRowView)("UID"), m_ViewModel.SelectedType("TYPE_UID"), CType(CType(e.Row.Item, DataRowView)("Anzahl"), Integer))
                    If maxConnectedCPs.Count > 0 Then
                        msg = String.Format("Die Anzahl kann nicht auf {0} geändert werden." & vbNewLine & "Folgende Verbindungspunkte sind noch verbunden:" & vbNewLine, CType(e.Row.Item, DataRowView)("Anzahl"))
                        For Each pe As PIDXEntry In maxConnectedCPs
                            ' Each entry is listed as "parent: entry", with the parent element
                            ' looked up from the entry's HID.
                            Dim parentHid As String = HID.GetHIDParent(pe.HID)
                            Dim phid As New HID(parentHid)
                            Dim pent As PIDXEntry = DataElements.SelectElement(m_ds, phid, "")
                            msg = msg & pent.Name & ": " & pe.Name & vbNewLine
                        Next
                    End If
                End If

                ' Last is compared as text, so any change is checked, and the lookup is done with
                ' a count of 0.
                If .Item("Last").ToString <> existing("Last").ToString Then
                    Dim maxConnectedCPs As List(Of PIDXEntry) = DBLayerCPS.SelectMaxConnectedCPs(m_ds, m_Container.Resolve(Of ApplicationSpace), CType(e.Row.Item, DataRowView)("UID"), m_ViewModel.SelectedType("TYPE_UID"), 0)
                    If maxConnectedCPs.Count > 0 Then
                        ' Puts a blank line between the Anzahl section and the Last section when
                        ' both apply.
                        If msg <> String.Empty Then
                            msg = msg & vbNewLine
                        End If
                        msg = msg & "Die Last kann nicht geändert werden." & vbNewLine & "Folgende Verbindungspunkte sind noch verbunden:" & vbNewLine
                        For Each pe As PIDXEntry In maxConnectedCPs
                            Dim parentHid As String = HID.GetHIDParent(pe.HID)
                            Dim phid As New HID(parentHid)
                            Dim pent As PIDXEntry = DataElements.SelectElement(m_ds, phid, "")
                            msg = msg & pent.Name & ": " & pe.Name & vbNewLine
                        Next
                    End If
                End If

                If msg <> String.Empty Then
                    ' Cancelling keeps the row in edit mode, so the refused values are not
                    ' committed.
                    e.Cancel = True
                    MsgBox(msg, MsgBoxStyle.Information, "IT Dokumentation...")
                Else
                    DBLayerCPS.UpdateCPAssign(m_ds, e.Row.Item)
                End If
            End With

            m_ViewModel.LoadConnectionPoints()
        Catch ex As Exception
            LogHandler.ShowError(GetType(Interfaces), "Fehler beim Speichern.", ex)
        End Try
        ' The catch handles every exception, so the flag is always cleared.
        m_RowEditEnding = False
    End Sub

#Region "Schnittstellen"
    Private Sub dgIF_BeginningEdit(ByVal sender As Object, ByVal e As System.Windows.Controls.DataGridBeginningEditEventArgs) Handles dgIF.BeginningEdit
        ' BeginningEdit fires for each cell edited, so only the first one in a row records values;
        ' the rest would capture values already changed.
        If m_IFoldName Is Nothing AndAlso m_IFoldBeschr Is Nothing Then
            m_IFoldName = CType(e.Row.Item, DataRowView).Item("Name")
            m_IFoldBeschr = CType(e.Row.Item, DataRowView).Item("Beschreibung")
        End If
    End Sub

    Private Sub dgIF_RowEditEnding(ByVal sender As Object, ByVal e As System.Windows.Controls.DataGridRowEditEndingEventArgs) Handles dgIF.RowEditEnding
        Try
            ' Only a commit saves; a cancelled edit still clears the recorded values below.
            If e.EditAction = DataGridEditAction.Commit Then
                DBLayerCPS.UpdateInterface(m_ds, m_IFoldName, m_IFoldBeschr, e.Row.Item)
                m_ViewModel.LoadInterfaces()
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(Interfaces), "Fehler beim Speichern der Schnittstelle.", ex)
        End Try
        m_IFoldBeschr = Nothing
        m_IFoldName = Nothing

    End Sub
#End Region

    ''' <summary>
    ''' Refreshes the command's CanExecute when the menu opens, so the menu item reflects the
    ''' current selection.
    ''' </summary>
    Private Sub CP_ContextMenu_Opened(ByVal sender As System.Object, ByVal e As RoutedEventArgs)
        m_ViewModel.CommandCPUnassign.RaiseCanExecuteChanged()
    End Sub

    Private Sub Type_ContextMenu_Opened(ByVal sender As System.Object, ByVal e As RoutedEventArgs)
        m_ViewModel.CommandTypeUnassign.RaiseCanExecuteChanged()
    End Sub

    ''' <summary>
    ''' Both the delete and the image command are refreshed, because this menu offers both.
    ''' </summary>
    Private Sub Interface_ContextMenu_Opened(ByVal sender As System.Object, ByVal e As RoutedEventArgs)
        m_ViewModel.CommandDeleteInterface.RaiseCanExecuteChanged()
        m_ViewModel.CommandAssignImage.RaiseCanExecuteChanged()
    End Sub

    Private Sub dgIF_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        If e.Key = Key.Enter Then
            e.Handled = True
        End If
    End Sub

    Private Sub dgCP_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        If e.Key = Key.Enter Then
            e.Handled = True
        End If
    End Sub

    Private Sub dgTypes_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        If e.Key = Key.Enter Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Hiding ignores case, but the editable Passthrough check is case-sensitive; every other
    ''' visible column is read-only.
    ''' </summary>
    Private Sub dgTypes_AutoGeneratingColumn(ByVal sender As Object, ByVal e As System.Windows.Controls.DataGridAutoGeneratingColumnEventArgs)
        If e.PropertyName.ToLower = "uid" _
            OrElse e.PropertyName.ToLower = "id" Then
            e.Cancel = True
        End If

        If e.PropertyName <> "Passthrough" Then
            e.Column.IsReadOnly = True
        Else
            e.Column.IsReadOnly = False
        End If
    End Sub

    ''' <summary>
    ''' Saved without a reload, so the grid keeps showing the edited values. A cancelled row edit
    ''' saves nothing.
    ''' </summary>
    Private Sub dgTypes_RowEditEnding(ByVal sender As Object, ByVal e As System.Windows.Controls.DataGridRowEditEndingEventArgs) Handles dgTypes.RowEditEnding
        If e.EditAction = DataGridEditAction.Cancel Then Exit Sub
        Try
            DBLayerCPS.UpdateTypeAssign(m_ds, e.Row.Item)
        Catch ex As Exception
            LogHandler.ShowError(GetType(Interfaces), "Fehler beim Speichern der Elementvorlage.", ex)
        End Try
    End Sub

End Class
