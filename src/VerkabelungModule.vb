' Plugs a cabling feature into a Prism shell that uses a Unity container. Initialize registers
' views and commands, then fills each shell region by name: it moves cached view instances into
' content regions, and adds toolbar buttons and context-menu entries bound to shell commands.
' Those commands run database maintenance through the shared data source: merging duplicate
' connection points, generating patch panels for cabinets, and building a report table. Event
' handlers track the element currently viewed or edited in SelectedElement, which gates the delete
' command. They also copy standard connections onto successor elements and append connection
' columns to object lists.
Imports Microsoft.Practices.Prism.Commands
Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.Prism.Modularity
Imports Microsoft.Practices.Prism.Regions
Imports Unity
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.ModuleLayers.CPS
Imports TORTERIO
Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' OnDemand False makes Prism load and initialize the module at startup instead of on request.
''' </summary>
<ModuleAttribute(ModuleName:="VerkabelungModule", OnDemand:=False)>
Public Class VerkabelungModule
    Implements IModule

    Dim m_AppSpace As ApplicationSpace
    Dim m_Container As IUnityContainer
    Dim m_Regionmanager As IRegionManager
    Dim m_Registry As IRegionViewRegistry
    Dim m_EventAggregator As IEventAggregator
    ''' <summary>
    ''' Data source behind every query, transaction and DBLayerCPS call in this module.
    ''' </summary>
    Private ds As TORTERIO.XMLStructure.TORTERIODataSource
    ''' <summary>
    ''' Element last shown or edited, set by OnCommandExecuted and read by the delete command;
    ''' Nothing until such a command has run.
    ''' </summary>
    Private SelectedElement As PIDXEntry

    ''' <summary>
    ''' These handlers are not bound to controls directly; AddButtonToMainToolbar and
    ''' AddButtonToObjectTree register each one into a shell UICommand when the matching region
    ''' appears.
    ''' </summary>
    Private m_ShowReportsCommand As DelegateCommand(Of Object) = New DelegateCommand(Of Object)(AddressOf OnShowReports)
    Private m_ShowVerwaltungCommand As DelegateCommand(Of Object) = New DelegateCommand(Of Object)(AddressOf OnShowVerwaltung)
    ''' <summary>
    ''' The delete command's enabled state is re-evaluated only when OnCommandExecuted calls
    ''' RaiseCanExecuteChanged after the selection changes.
    ''' </summary>
    Private m_DeleteInstanceCommand As DelegateCommand(Of Object) = New DelegateCommand(Of Object)(AddressOf OnDeleteInstance, AddressOf OnCanDeleteInstance)
    Private m_CleanDoubleCP As DelegateCommand(Of Object) = New DelegateCommand(Of Object)(AddressOf OnCleanDoubleCP)
    Private m_CreateSchraenkeCommand As DelegateCommand(Of Object) = New DelegateCommand(Of Object)(AddressOf OnCreateSchraenke)


    ''' <summary>
    ''' Only stores the injected services; all wiring waits for Initialize, which Prism calls after
    ''' construction.
    ''' </summary>
    Public Sub New(ByVal container As IUnityContainer, ByVal appSpace As ApplicationSpace, ByVal regionmanager As IRegionManager, ByVal registry As IRegionViewRegistry, ByVal eventaggregator As IEventAggregator, ds As TORTERIO.XMLStructure.TORTERIODataSource)
        MyBase.New()
        Me.m_Container = container
        Me.m_AppSpace = appSpace

        m_Regionmanager = regionmanager
        m_Registry = registry
        m_EventAggregator = eventaggregator
        Me.ds = ds

    End Sub

    Public Sub Initialize() Implements IModule.Initialize
        m_Container.RegisterType(Of VerkabMain)()
        m_Container.RegisterType(Of VerkabMainViewModel)()
        ' The region callbacks below look commands up by name through m_AppSpace, so the commands
        ' are registered before any region is handled.
        Commands.RegisterCommands(Me.ds, Me.m_AppSpace)

        Dim x As AppSpaceBootStrapper = m_Container.Resolve(Of AppSpaceBootStrapper)()
        ' Subscribing before replaying the existing regions makes regions created later get
        ' content as well; the loop covers regions that already exist, passing Nothing as sender.
        AddHandler x.RegionAdded, AddressOf OnRegionAdded
        For Each r As IRegion In m_Regionmanager.Regions
            OnRegionAdded(Nothing, New RegionAddedEventArgs(r))
        Next

        ' The True argument keeps a strong reference to the handler, so the subscription lives as
        ' long as the aggregator; the upgrade-data subscription further down uses Prism's default
        ' weak reference.
        m_EventAggregator.GetEvent(Of Events.CommandExecutedEvent).Subscribe(AddressOf OnCommandExecuted, True)
        m_EventAggregator.GetEvent(Of Events.CanCommandExecuteEvent).Subscribe(AddressOf OnCanCommandExecuted, True)

        m_EventAggregator.GetEvent(Of Events.SuccessorCreatedEvent).Subscribe(AddressOf OnSuccessorCreated, True)
        m_EventAggregator.GetEvent(Of Events.ObjectListUpgradeDataEvent).Subscribe(AddressOf OnObjectListUpgradeData)
    End Sub

    ''' <summary>
    ''' Chooses content by region name and ignores unknown names. Any exception is shown in a
    ''' message box instead of propagating, so during the replay in Initialize the remaining regions
    ''' are still handled.
    ''' </summary>
    Private Sub OnRegionAdded(ByVal sender As Object, ByVal e As RegionAddedEventArgs)
        Try

            Dim dManager As TORRANORRegionManager = e.Region.RegionManager

            Select Case e.RegionName
                Case Regions.Verkabelung_Main
                    AddMain(e)
                Case Regions.CPEdit
                    AddCPEdit(e)
                Case Regions.MainToolBar
                    ' Each button appears only if the current user may execute its command;
                    ' AddButtonToMainToolbar applies the check.
                    AddButtonToMainToolbar(e.Region, m_AppSpace.GetCommand(Commands.Verkabelung_Reports), m_ShowReportsCommand)
                    AddButtonToMainToolbar(e.Region, m_AppSpace.GetCommand(Commands.Verkabelung_Verwaltung), m_ShowVerwaltungCommand)
                    AddButtonToMainToolbar(e.Region, m_AppSpace.GetCommand(Commands.Verkabelung_CleanDoubleCP), m_CleanDoubleCP)
                    AddButtonToMainToolbar(e.Region, m_AppSpace.GetCommand(Commands.Verkabelung_CreateSchraenke), m_CreateSchraenkeCommand)
                Case Regions.ObjectTreeContextMenu
                    Dim reports As UICommand = m_AppSpace.GetCommand(Commands.Verkabelung_Reports)
                    ' The separator depends on the Reports command's permission, while the delete
                    ' entry below applies its own check.
                    If reports IsNot Nothing AndAlso m_AppSpace.CanCommandExecute(reports.Id, Nothing) Then
                        Dim sep As Separator = New Separator
                        e.Region.Add(sep)
                    End If
                    AddButtonToObjectTree(e.Region, m_AppSpace.GetCommand(Commands.Verkabelung_Delete_Instance), m_DeleteInstanceCommand)
                Case Regions.Dependency_DEPPanel
                    AddDependencyPanel(e)
                Case Regions.DependencyTree
                    AddDependencyTree(e)
                Case Regions.ElementAssigns
                    ' These two views are created through the region manager together with their
                    ' view models rather than cached in this class.
                    dManager.AddControlToRegionStatic(Of ElementAssigns, ElementAssignsViewModel)(e, m_AppSpace)
                Case Regions.LIEGTree
                    dManager.AddControlToRegionStatic(Of LIEGTree, LIEGTreeViewModel)(e, m_AppSpace)
            End Select
        Catch ex As Exception
            MsgBox("Fehler beim Auflösen einer Region." & vbNewLine & ex.Message, MsgBoxStyle.Critical, "Fehler...")
        End Try

    End Sub

    ''' <summary>
    ''' One cached instance, resolved on first use and moved to whichever Verkabelung_Main region is
    ''' raised.
    ''' </summary>
    Private m_Main As VerkabMain

    ''' <summary>
    ''' A WPF element can have only one logical parent, so the cached view is taken out of the
    ''' region and off any ContentControl host before being added again. A parent of any other type
    ''' raises an exception, which OnRegionAdded shows to the user. AddCPEdit, AddDependencyPanel
    ''' and AddDependencyTree follow the same steps for their own cached views.
    ''' </summary>
    Private Sub AddMain(ByVal e As RegionAddedEventArgs)
        If m_Main Is Nothing Then
            m_Main = m_Container.Resolve(Of VerkabMain)()
        End If

        ' The parent is read before the region removal below.
        Dim parent As DependencyObject = LogicalTreeHelper.GetParent(m_Main)

        ' Removing first keeps a repeated event for the same region from listing the view twice.
        If e.Region.Views.Contains(m_Main) Then
            e.Region.Remove(m_Main)
        End If

        ' A view without a parent needs no detaching, so this branch is empty.
        If parent Is Nothing Then
        ElseIf TypeOf (parent) Is ContentControl Then
            CType(parent, ContentControl).Content = Nothing
        Else
            Throw New Exception("Parent type unknown - " & parent.GetType.FullName)
        End If

        e.Region.Add(m_Main)
    End Sub
    ''' <summary>
    ''' Cached like m_Main and reused across CPEdit regions.
    ''' </summary>
    Private m_CPEdit As CPEdit
    Private Sub AddCPEdit(ByVal e As RegionAddedEventArgs)
        If m_CPEdit Is Nothing Then
            m_CPEdit = m_Container.Resolve(Of CPEdit)()
        End If

        Dim parent As DependencyObject = LogicalTreeHelper.GetParent(m_CPEdit)

        If e.Region.Views.Contains(m_CPEdit) Then
            e.Region.Remove(m_CPEdit)
        End If

        If parent Is Nothing Then
        ElseIf TypeOf (parent) Is ContentControl Then
            CType(parent, ContentControl).Content = Nothing
        Else
            Throw New Exception("Parent type unknown - " & parent.GetType.FullName)
        End If

        e.Region.Add(m_CPEdit)
    End Sub

    ''' <summary>
    ''' Cached like m_Main and reused across Dependency_DEPPanel regions.
    ''' </summary>
    Private m_DepPanel As DependencyPanel
    Private Sub AddDependencyPanel(ByVal e As RegionAddedEventArgs)
        If m_DepPanel Is Nothing Then
            m_DepPanel = m_Container.Resolve(Of DependencyPanel)()
        End If

        Dim parent As DependencyObject = LogicalTreeHelper.GetParent(m_DepPanel)

        If e.Region.Views.Contains(m_DepPanel) Then
            e.Region.Remove(m_DepPanel)
        End If

        If parent Is Nothing Then
        ElseIf TypeOf (parent) Is ContentControl Then
            CType(parent, ContentControl).Content = Nothing
        Else
            Throw New Exception("Parent type unknown - " & parent.GetType.FullName)
        End If

        e.Region.Add(m_DepPanel)
    End Sub

    ''' <summary>
    ''' Cached like m_Main and reused across DependencyTree regions.
    ''' </summary>
    Private m_DepTree As DependencyTree
    Private Sub AddDependencyTree(ByVal e As RegionAddedEventArgs)
        If m_DepTree Is Nothing Then
            m_DepTree = m_Container.Resolve(Of DependencyTree)()
        End If

        Dim parent As DependencyObject = LogicalTreeHelper.GetParent(m_DepTree)

        If e.Region.Views.Contains(m_DepTree) Then
            e.Region.Remove(m_DepTree)
        End If

        If parent Is Nothing Then
        ElseIf TypeOf (parent) Is ContentControl Then
            CType(parent, ContentControl).Content = Nothing
        Else
            Throw New Exception("Parent type unknown - " & parent.GetType.FullName)
        End If

        e.Region.Add(m_DepTree)
    End Sub

    ''' <summary>
    ''' The button is bound to the shell's UICommand, not to the module's DelegateCommand, and takes
    ''' its caption from that command. The Contains guard registers the DelegateCommand once, so a
    ''' region raised again does not make one click run the handler twice. Nothing is added if the
    ''' command is unknown or the user may not execute it.
    ''' </summary>
    Private Sub AddButtonToMainToolbar(ByVal region As IRegion, ByVal cmd As UICommand, ByVal command As DelegateCommand(Of Object))
        If cmd IsNot Nothing AndAlso m_AppSpace.CanCommandExecute(cmd.Id, Nothing) Then
            Dim btn As New System.Windows.Controls.Button

            btn.Command = cmd
            btn.Content = cmd.Text
            If Not cmd.RegisteredCommands.Contains(command) Then
                cmd.RegisterCommand(command)
            End If

            region.Add(btn)
        End If
    End Sub

    ''' <summary>
    ''' Same pattern as AddButtonToMainToolbar, but it builds a MenuItem, and failures are only
    ''' logged, not shown to the user.
    ''' </summary>
    Private Sub AddButtonToObjectTree(ByVal region As IRegion, ByVal cmd As UICommand, ByVal command As DelegateCommand(Of Object))
        Try
            If cmd IsNot Nothing AndAlso m_AppSpace.CanCommandExecute(cmd.Id, Nothing) Then
                Dim item As New MenuItem

                item.Command = cmd
                item.Header = cmd.Text

                If Not cmd.RegisteredCommands.Contains(command) Then
                    cmd.RegisterCommand(command)
                End If

                region.Add(item)
            End If
        Catch ex As Exception
            LogHandler.LogError(GetType(VerkabelungModule), ex.ToString, ex)
        End Try
    End Sub

    Private Sub OnShowVerwaltung(ByVal param As Object)
        ' Resolves the dialog content through the container and blocks until the window closes.
        Dim w As Window = FDialog.CreateDialog(Of Verwaltung)("Beziehungsverwaltung", m_Container)
        w.ShowDialog()
    End Sub

    ''' <summary>
    ''' Builds a pivot table with one row per assigned type instance and one column per assigned
    ''' connection point. Each connected element writes "HID; SERIALNR" into the column named by its
    ''' cp value. Example: CP rows ("Port",1) and ("Port",2) give columns Port1 and Port2, and a
    ''' connection with cp "Port2", HID "A" and serial "7" sets Port2 to "A; 7".
    ''' </summary>
    Private Sub OnShowReports(ByVal param As Object)
        Try

            Dim ds_Instances As DataTable = DBLayerCPS.SelectAssignedTypes(Me.ds)
            Dim ds_CPs As DataTable = DBLayerCPS.SelectAssignedCPs(Me.ds)

            'determin neccuantry columns
            For Each type As DataRow In ds_CPs.Rows
                ' The column name is DefaultInstanceName followed by number, and the cp values of
                ' connected elements must match these names.
                ds_Instances.Columns.Add(type("DefaultInstanceName") & type("number"))
            Next

            For Each instanceRow As DataRow In ds_Instances.Rows
                Dim ds_cons As DataTable = DBLayerCPS.SelectConnectedElements(Me.ds, instanceRow("HID"))
                If ds_cons.Rows.Count > 0 Then
                    For Each Element As DataRow In ds_cons.Rows
                        instanceRow(Element("cp")) = Element("HID") & "; " & Element("SERIALNR")
                    Next
                Else
                    ' Delete only marks the row; AcceptChanges below removes instances without
                    ' connections from the table.
                    instanceRow.Delete()
                End If
            Next
            ds_Instances.AcceptChanges()
            ' Marks this module as caller while the dialog is created. Show does not block, so the
            ' value is reset to empty as soon as the window opens and is readable only during
            ' creation.
            m_Container.RegisterInstance("CallingModule", "OD")

            Dim w As Window = FDialog.CreateDialog(Of Reports)("Berichte Beziehungen", m_Container)

            w.Show()

            m_Container.RegisterInstance("CallingModule", String.Empty)

        Catch ex As Exception
            LogHandler.ShowError(GetType(VerkabelungModule), "Fehler beim Öffnen der Berichte.", ex)
        End Try
    End Sub

    Private Sub OnDeleteInstance(ByVal param As Object)
        ' Relies on OnCanDeleteInstance having returned True, which requires SelectedElement to be
        ' set.
        DBLayerCPS.DeleteInstance(Me.ds, SelectedElement.HID)
    End Sub

    ''' <summary>
    ''' Enabled only for a selected element that has at least one interface instance and is not
    ''' connected. Both queries run on every CanExecute evaluation.
    ''' </summary>
    Private Function OnCanDeleteInstance(ByVal param As Object) As Boolean
        If SelectedElement IsNot Nothing Then
            Return DBLayerCPS.SelectInterfaceInstances(Me.ds, SelectedElement.HID).Rows.Count > 0 AndAlso
                Not DBLayerCPS.IsElementConnected(Me.ds, SelectedElement.HID)
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Merges duplicate connection points inside one transaction. For each HID with more than one
    ''' connection-point row, the oldest row by CRDAT is kept. Medium assignments of the other rows
    ''' are repointed to its CP_UID, and the other rows' pidx and connection-point rows are deleted.
    ''' Example: HID X with U1 (oldest, CP_UID C1) and U2 (C2) has assignments on C2 moved to C1,
    ''' and U2 is removed from both tables. Any failure rolls back every element.
    ''' </summary>
    Private Sub OnCleanDoubleCP(ByVal param As Object)
        Dim query As String

        Try
            Me.ds.BeginTransaction()
            query = "select pidx.HID from torterio_torranor.pidx" & vbNewLine
            query &= "inner join torterio_torranor.OD_CONNECTIONPOINT_INSTANCES as cp on pidx.uid=cp.uid" & vbNewLine

            query &= "group by pidx.hid" & vbNewLine
            query &= "having COUNT(pidx.hid)>1"

            ' get element with double connectionpoints
            Dim dt As DataTable = Me.ds.RunQuery(query)

            For Each row As DataRow In dt.Rows
                ' Quotes are doubled because the HID is spliced into SQL text.
                Dim elementHID As String = row("HID").ToString().Replace("'", "''")

                query = "SELECT Top 1 pidx.UID, cp.ID, cp.CP_UID FROM torterio_torranor.pidx" & vbNewLine
                query &= "INNER JOIN TORTERIO_TORRANOR.OD_CONNECTIONPOINT_INSTANCES as cp on pidx.uid=cp.uid" & vbNewLine
                query &= "WHERE pidx.HID = '" & elementHID & "' order by CRDAT"

                ' get first connectionpoint - this will be saved
                Dim drCP As DataRow = Me.ds.RunQuery(query).Rows(0)

                query = "SELECT pidx.UID, cp.ID, cp.CP_UID FROM torterio_torranor.pidx" & vbNewLine
                query &= "INNER JOIN TORTERIO_TORRANOR.OD_CONNECTIONPOINT_INSTANCES as cp on pidx.uid=cp.uid" & vbNewLine
                ' All rows of the HID except the kept one, identified by its UID.
                query &= "WHERE pidx.HID = '" & elementHID & "' AND pidx.UID <> '" & drCP("UID").ToString() & "'"

                ' fetch all other connectionpoints
                Dim sourcedt As DataTable = Me.ds.RunQuery(query)

                ' The update and both deletes go as one batch per duplicate. The assignments are
                ' moved before the duplicate rows are deleted.
                For Each sourceRow As DataRow In sourcedt.Rows
                    ' Set updates - one for connection
                    query = "UPDATE TORTERIO_TORRANOR.OD_CPMEDIUM_INSTANCES_ASSIGN SET CP_UID = '" & drCP("CP_UID").ToString() & "' WHERE CP_UID = '" & sourceRow("CP_UID").ToString() & "'" & vbNewLine

                    ' delete updates - one for pidx entry, one for cp
                    query &= "DELETE FROM TORTERIO_TORRANOR.PIDX WHERE UID = '" & sourceRow("UID").ToString() & "'" & vbNewLine
                    query &= "DELETE FROM TORTERIO_TORRANOR.OD_CONNECTIONPOINT_INSTANCES WHERE UID = '" & sourceRow("UID").ToString() & "'" & vbNewLine

                    ' execute query
                    Me.ds.ExcecuteNonQuery(query)
                Next
            Next

            ' Commits only after every duplicated HID has been processed.
            Me.ds.CommitTransaction()

            MsgBox("Fertig", MsgBoxStyle.Information, "Bereinigen...")
        Catch ex As Exception
            Me.ds.RollbackTransaction()
            LogHandler.ShowError(GetType(VerkabelungModule), ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' For each dose-type element, derives a patch-panel HID from fixed slices of the dose HID and
    ''' a cabinet HID from its prefix. It then creates the panel, gives the cabinet and the panel a
    ''' standard interface with a connection point, and connects the two. Finally it adds a network
    ''' interface with one RJ45 port per matching subdevice. Every step checks for existing data
    ''' first, and the query skips derived HIDs that already exist as patch panels. No transaction
    ''' is used, so a failure leaves earlier rows in place.
    ''' </summary>
    Private Sub OnCreateSchraenke(ByVal param As Object)
        ' get subdevices. these are dosen
        Dim query As String = "select distinct SUBSTRING(HID,1,23) + SUBSTRING(HID,26,10) as HID, SUBSTRING(HID,16,8) + SUBSTRING(HID,26,10) as NAME," & vbNewLine
        ' DISTINCT collapses doses that map to the same panel into one row.
        query &= "SUBSTRING(HID,1,22) as SCHRANK_HID" & vbNewLine
        query &= "from torterio_torranor.pidx" & vbNewLine
        query &= "where TYPE_UID='" & FixedGUIDs.IT_DoseTypeID.ToString() & "' and SUBSTRING(HID,1,23) + SUBSTRING(HID,26,10) not in (select HID from torterio_torranor.pidx where TYPE_UID='" & FixedGUIDs.IT_PatchPanelTypeID.ToString() & "')" & vbNewLine
        query &= "order by HID" & vbNewLine

        Dim dt As DataTable = Me.ds.RunQuery(query)

        ' set connectionpoint where we want to connect the the new patch panel
        ' if we can't find one, don't connect. User can connect later by hand.
        Dim cpSource As Guid
        Dim cpTargetID As Guid
        ' Used for the connection-point creation; the port inserts further down read the user ID
        ' from another security provider.
        Dim userid As Integer = Me.m_AppSpace.SecurityProvider.RKVSecurityProperty.CurrentUser.ID

        For Each row As DataRow In dt.Rows
            Dim NeuePatchPanelHID As String = row("HID").ToString()
            Dim PatchPanelBEZEICHNUNG As String = row("NAME").ToString()
            Dim SchrankHID As String = row("SCHRANK_HID").ToString()

            ' create patchpanel if she dosen't exists
            If DataElements.SelectElement(Me.ds, New HID(NeuePatchPanelHID)) Is Nothing Then
                DataElements.InsertElement(Me.ds, NeuePatchPanelHID, FixedGUIDs.IT_PatchPanelTypeID, PatchPanelBEZEICHNUNG, String.Empty, Me.m_AppSpace.SecurityProvider.UID)
            End If

            ' create standardinterface at tower
            Dim schrankinterfaceid As Guid
            If Not DBLayerCPS.ExistsInterfaceInstance(Me.ds, FixedGUIDs.Standard_Zuweisung_Interface_DefID, SchrankHID) Then
                schrankinterfaceid = DBLayerCPS.CreateInterfaceInstance(Me.ds, FixedGUIDs.Standard_Zuweisung_Interface_DefID, SchrankHID, String.Empty, "Standardverbindung")
                ' The level passed is the owner's HID level plus one, so the connection point sits
                ' one level below its element.
                DBLayerCPS.CreateCPInstances(Me.ds, FixedGUIDs.Standard_Zuweisung_CP_DefID, "", schrankinterfaceid, 1, "StandardCP", FixedGUIDs.Standard_Zuweisung_CP_TypeID,
                                                     SchrankHID, New HID(SchrankHID).Level + 1, 1, False, userid)
            End If

            ' create standardinterface at patchanel
            Dim patchpanelinterfaceid As Guid
            If Not DBLayerCPS.ExistsInterfaceInstance(Me.ds, FixedGUIDs.Standard_Zuweisung_Interface_DefID, NeuePatchPanelHID) Then
                patchpanelinterfaceid = DBLayerCPS.CreateInterfaceInstance(Me.ds, FixedGUIDs.Standard_Zuweisung_Interface_DefID, NeuePatchPanelHID, String.Empty, "Standardverbindung")
                DBLayerCPS.CreateCPInstances(Me.ds, FixedGUIDs.Standard_Zuweisung_CP_DefID, "", patchpanelinterfaceid, 1, "StandardCP", FixedGUIDs.Standard_Zuweisung_CP_TypeID,
                                                     NeuePatchPanelHID, New HID(NeuePatchPanelHID).Level + 1, 1, False, userid)
            End If

            ' connect patchpanel with tower
            cpSource = GetCPID(SchrankHID)
            cpTargetID = GetCPID(NeuePatchPanelHID)

            If Not cpSource = Guid.Empty AndAlso Not cpTargetID = Guid.Empty Then
                ' Skips the pair if a standard connection between cabinet and panel already
                ' exists.
                If Not DBLayerCPS.AreElementsConnected(Me.ds, SchrankHID, NeuePatchPanelHID, FixedGUIDs.Standard_Zuweisung_Interface_DefID) Then
                    DBLayerCPS.CreateConnection(Me.ds, cpSource, cpTargetID, String.Empty, FixedGUIDs.Standard_Zuweisung_Schema, FixedGUIDs.Standard_Zuweisung_Medium_DefID, "Standardmedium")
                End If
            End If

            ' create network interface if the dosen't have one
            If Not DBLayerCPS.ExistsInterfaceInstance(Me.ds, FixedGUIDs.IT_NetworkInterface_DefID, NeuePatchPanelHID) Then
                DBLayerCPS.CreateInterfaceInstance(Me.ds, FixedGUIDs.IT_NetworkInterface_DefID, NeuePatchPanelHID, String.Empty, "Netzwerk - CU")

                'get subdevices with connected networkdevices
                query = "SELECT * " & vbNewLine
                query &= "FROM TORTERIO_TORRANOR.PIDX" & vbNewLine
                ' Matches every pidx row whose derived HID equals this panel's HID, that is, the
                ' doses mapped to it; ORDER BY HID makes port numbers follow HID order.
                query &= "WHERE SUBSTRING(HID,1,23) + SUBSTRING(HID,26,10) = '" & NeuePatchPanelHID.Replace("'", "''") & "'" & vbNewLine
                query &= "ORDER BY HID" & vbNewLine

                ' The new interface's UID is read back here because the return value of
                ' CreateInterfaceInstance above is discarded.
                Dim intid As Object = DBLayerCPS.SelectInterfaceInstance(ds, NeuePatchPanelHID, FixedGUIDs.IT_NetworkInterface_DefID).Item("UID")
                Dim dt_Subdevices As DataTable = ds.RunQuery(query)

                ' create ports for the cp - ddestination port for the connections
                query = "INSERT INTO TORTERIO_TORRANOR.PIDX (UID, HID, HID_TYPEID, TYPE_UID, STATE, CHILDS, INTEND, CHUID, CHDAT, CRUID, CRDAT, NAME)" & vbNewLine
                query &= "VALUES (@uid, @hid, 1, @tid, @state, 0, @level, @userid, GETDATE(), @userid, GETDATE(), @name)" & vbNewLine & vbNewLine
                query &= "INSERT INTO TORTERIO_TORRANOR.OD_CONNECTIONPOINT_INSTANCES (CP_UID,DefID, Beschreibung, INT_INS_ID, UID, HID, Portnummer)" & vbNewLine
                query &= "VALUES (@cpuid, @defid, @rem, @intid, @uid, @hid, @pnr)" & vbNewLine & vbNewLine
                query &= "UPDATE TORTERIO_TORRANOR.PIDX SET CHILDS=1 WHERE HID=@elhid"
                ' Example: three matching subdevices give ports 1, 2 and 3, with HIDs panel HID &
                ' "-" & NAME.
                Dim portnumber As Integer = 1

                For Each innersubdevice As DataRow In dt_Subdevices.Rows
                    Dim params As New List(Of Common.DbParameter)
                    params.Add(ds.GetNewParameter("@defid", 1))
                    params.Add(ds.GetNewParameter("@rem", ""))
                    params.Add(ds.GetNewParameter("@intid", intid))
                    params.Add(ds.GetNewParameter("@name", innersubdevice("NAME")))
                    ' Fresh GUIDs per port, for the pidx row and for the connection point.
                    params.Add(ds.GetNewParameter("@uid", Guid.NewGuid()))
                    params.Add(ds.GetNewParameter("@cpuid", Guid.NewGuid()))
                    params.Add(ds.GetNewParameter("@hid", NeuePatchPanelHID & "-" & innersubdevice("NAME")))
                    params.Add(ds.GetNewParameter("@tid", FixedGUIDs.IT_CPRJ45TypeID))
                    params.Add(ds.GetNewParameter("@userid", TORTERIOPlugIn.DRARALIOSecurityProvider.CurrentUser.ID))
                    params.Add(ds.GetNewParameter("@elhid", NeuePatchPanelHID))
                    params.Add(ds.GetNewParameter("@level", New HID(NeuePatchPanelHID).Level + 1))
                    params.Add(ds.GetNewParameter("@pnr", portnumber))
                    params.Add(ds.GetNewParameter("@state", PIDXEntryState.RemoteCreated))
                    ds.ExcecuteNonQuery(query & vbNewLine, params.ToArray())
                    portnumber += 1
                Next
            End If
        Next

        MsgBox("Fertig!", MsgBoxStyle.Information, "Schänke anlegen...")
    End Sub

    ''' <summary>
    ''' Returns the CP_UID of the row SelectCPInstance yields for the value 1 on the element's
    ''' standard interface, or Guid.Empty if either lookup finds nothing.
    ''' </summary>
    Private Function GetCPID(ByVal ElementHID As String) As Guid
        Dim Interfacestandard As DataRow = DBLayerCPS.SelectInterfaceInstance(ds, ElementHID, FixedGUIDs.Standard_Zuweisung_Interface_DefID)

        If Interfacestandard IsNot Nothing Then
            Dim s As DataRow = DBLayerCPS.SelectCPInstance(ds, Interfacestandard("UID"), 1)
            If s IsNot Nothing Then
                Return s("CP_UID")
            End If
        End If

        Return Guid.Empty
    End Function


    ''' <summary>
    ''' Reacts to shell-wide commands by name. View and Edit store the element and refresh the
    ''' delete command's enabled state, while Remove also deletes the element's instance data. A
    ''' Param of another type throws, and the exception is only logged.
    ''' </summary>
    Private Sub OnCommandExecuted(ByVal e As TORRANOR.Framework.Core.Events.CommandExecutedEventArgs)
        Try
            Select Case e.Command.Name
                Case "TORRANOR_Object_View", "TORRANOR_Object_Edit"
                    Dim param As TORRANOR.Framework.Core.SingleEntryCommandParameter = e.Param
                    SelectedElement = param.PIDXEntry

                    m_DeleteInstanceCommand.RaiseCanExecuteChanged()
                Case "TORRANOR_Object_Remove"
                    Dim param As TORRANOR.Framework.Core.SingleEntryCommandParameter = e.Param
                    TORRANOR.Framework.Core.ModuleLayers.CPS.DBLayerCPS.DeleteInstance(ds, param.HID)
            End Select

        Catch ex As Exception
            LogHandler.LogError(GetType(VerkabelungModule), ex.ToString, ex)
        End Try
    End Sub

    Private Sub OnCanCommandExecuted(ByVal e As TORRANOR.Framework.Core.Events.CanCommandExecuteEventsArgs)

    End Sub

    ''' <summary>
    ''' Gives a newly created successor a standard interface with one connection point. It then
    ''' recreates each standard connection of the source element from that new point to the same
    ''' sink. Example: a source connected to sinks S1 and S2 yields connections from the new
    ''' element's point to S1 and S2.
    ''' </summary>
    Private Sub OnSuccessorCreated(ByVal e As TORRANOR.Framework.Core.Events.SuccessorCreatedEventArgs)
        Dim uid As Integer = Me.m_AppSpace.SecurityProvider.RKVSecurityProperty.CurrentUser.ID
        Dim interfaceid As Guid
        interfaceid = DBLayerCPS.CreateInterfaceInstance(Me.ds, FixedGUIDs.Standard_Zuweisung_Interface_DefID, e.NewHID, String.Empty, "Standardverbindung")
        DBLayerCPS.CreateCPInstances(Me.ds, FixedGUIDs.Standard_Zuweisung_CP_DefID, "", interfaceid, 1, "StandardCP", FixedGUIDs.Standard_Zuweisung_CP_TypeID,
                                             e.NewHID, New HID(e.NewHID).Level + 1, 1, False, uid)

        'Copy Standardverbindung
        Dim standardNewHID As Guid = DBLayerCPS.SelectStandardCPIDByHID(Me.ds, e.NewHID)

        Dim dt As DataTable = DBLayerCPS.SelectStandardConnectedElements(Me.ds, e.SourceHID)
        For Each r As DataRow In dt.Rows
            DBLayerCPS.CreateConnection(Me.ds, standardNewHID, r("SinkCP"), "", FixedGUIDs.Standard_Zuweisung_Schema, FixedGUIDs.Standard_Zuweisung_Medium_DefID, "Standardmedium")
        Next
    End Sub

    ''' <summary>
    ''' Enriches an object list in place with one query for all its HIDs. For each row it adds a
    ''' string column per connected interface name, filled with "NAME (HID)" entries joined by
    ''' semicolons. Example: two elements on interface Net give "Sw1 (H1);Sw2 (H2)". Tables without
    ''' an HID column or without rows are left untouched.
    ''' </summary>
    Private Sub OnObjectListUpgradeData(ByVal e As TORRANOR.Framework.Core.Events.ObjectListUpgradeDataEventArgs)
        If e.Table IsNot Nothing _
            AndAlso e.Table.Columns.Contains("HID") _
            AndAlso e.Table.Rows.Count > 0 Then

            Dim HIDList As New List(Of String)
            Dim hids As String

            For Each r As DataRow In e.Table.Rows
                ' Quotes are doubled because the values end up in an SQL IN list.
                If Not HIDList.Contains(r("HID").ToString) Then HIDList.Add(r("HID").ToString.Replace("'", "''"))
            Next
            ' Example: HIDs A and O'B give the list text 'A','O''B'.
            hids = "'" & Join(HIDList.ToArray, "','") & "'"

            Dim MyDataTable As DataTable = DBLayerCPS.SelectConnectedElementsFromHIDs(Me.ds, hids)

            If MyDataTable IsNot Nothing AndAlso MyDataTable.Rows.Count > 0 Then
                For Each iRow As DataRow In e.Table.Rows
                    ' HID1 is the list element's side of a connection; HID and NAME in the matched
                    ' rows describe the connected element.
                    Dim rr() As DataRow = MyDataTable.Select("HID1 = '" & iRow("HID").ToString & "'")
                    Dim connected As New List(Of String)

                    For Each r As DataRow In rr
                        Dim Column As String = r("IFName").ToString

                        If Not Column = String.Empty Then
                            If Not connected.Contains(Column) Then
                                connected.Add(Column)
                            End If
                            ' Columns are added on demand, so rows without connections on an
                            ' interface keep an empty value there.
                            If Not e.Table.Columns.Contains(Column) Then
                                e.Table.Columns.Add(Column, GetType(String))
                            End If

                            iRow(Column) &= r("NAME").ToString & " (" & r("HID").ToString & ");"
                        End If
                    Next

                    ' Only the columns written for this row are trimmed, removing the trailing
                    ' separator left by the appends above.
                    For Each Column As String In connected
                        iRow(Column) = iRow(Column).ToString.TrimEnd(";"c)
                    Next
                Next

                ' Accepts the added values so the table does not report them as pending changes.
                e.Table.AcceptChanges()
            End If
        End If
    End Sub
End Class
