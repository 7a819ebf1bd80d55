''' <summary>
''' Stand-in for the host framework's cabling data layer (interfaces, connection points, media,
''' connections and views). There is no database behind it: selects return new empty tables that
''' carry the columns the plug-in reads, filters on or writes into; single-row selects return
''' Nothing; creates return new ids; checks answer False; updates, assigns and deletes do nothing.
''' </summary>
Imports System.Data
Imports TORTERIO.XMLStructure
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.Domain.CPS

Namespace TORRANOR.Framework.Core.ModuleLayers.CPS

    Public NotInheritable Class DBLayerCPS

        Private Shared ReadOnly AsGuid As Type = GetType(Guid)
        Private Shared ReadOnly AsInt As Type = GetType(Integer)
        Private Shared ReadOnly AsBool As Type = GetType(Boolean)

        ''' <summary>New empty table. Each column name may be followed by its Type; without one the column is a String.</summary>
        Private Shared Function Table(ParamArray columns() As Object) As DataTable
            Dim t As New DataTable()
            For i As Integer = 0 To columns.Length - 1
                If TypeOf columns(i) Is String Then
                    Dim type As Type = If(i + 1 < columns.Length AndAlso TypeOf columns(i + 1) Is Type, CType(columns(i + 1), Type), GetType(String))
                    t.Columns.Add(CStr(columns(i)), type)
                End If
            Next
            Return t
        End Function

#Region "Interfaces"

        Public Shared Function SelectInterfaceDefinitions(ds As TORTERIODataSource) As DataTable
            Return Table("UID", AsGuid, "Name", "Beschreibung", "Passthrough", AsBool)
        End Function

        Public Shared Function SelectInterfaceDefinitions(ds As TORTERIODataSource, typeId As Guid) As DataTable
            Return Table("UID", AsGuid, "Name", "Beschreibung", "Passthrough", AsBool)
        End Function

        Public Shared Sub UpdateInterface(ds As TORTERIODataSource, oldName As Object, oldBeschreibung As Object, row As DataRowView)
        End Sub

        Public Shared Sub DeleteInterface(ds As TORTERIODataSource, name As String, beschreibung As String)
        End Sub

        Public Shared Function HasInterfaceTypesAssigned(ds As TORTERIODataSource, name As String, beschreibung As String) As Boolean
            Return False
        End Function

        Public Shared Function SelectTypesFromInterface(ds As TORTERIODataSource, name As String, beschreibung As String) As DataTable
            Return Table("TYPE_UID", AsGuid, "Name", "Passthrough", AsBool)
        End Function

        Public Shared Function SelectUnassignedTypesForInterface(ds As TORTERIODataSource, name As String, beschreibung As String) As DataTable
            Return Table("TYPE_UID", AsGuid, "Name")
        End Function

        Public Shared Sub AssignTypeToInterface(ds As TORTERIODataSource, name As String, beschreibung As String, typeUid As Guid)
        End Sub

        Public Shared Sub UnassignTypeToInterface(ds As TORTERIODataSource, name As String, beschreibung As String, typeUid As Guid)
        End Sub

        Public Shared Sub UpdateTypeAssign(ds As TORTERIODataSource, row As DataRowView)
        End Sub

        Public Shared Function HasTypeInstances(ds As TORTERIODataSource, typeUid As Guid) As Boolean
            Return False
        End Function

        Public Shared Function SelectConnectionPointsForInterface(ds As TORTERIODataSource, name As String, beschreibung As String, typeUid As Guid) As DataTable
            Return Table("UID", AsGuid, "Name", "DefaultInstanceName", "Anzahl", AsInt, "Last")
        End Function

        Public Shared Function GetIntID(ds As TORTERIODataSource, name As String, beschreibung As String, typeUid As Guid) As Guid
            Return Guid.Empty
        End Function

        Public Shared Function SelectConnectionPointDefinitionsForAssign(ds As TORTERIODataSource, intId As Guid) As DataTable
            Return Table("UID", AsGuid, "Name")
        End Function

        Public Shared Sub AssignCPToInterface(ds As TORTERIODataSource, name As String, beschreibung As String, typeUid As Guid, cpUid As Guid)
        End Sub

        Public Shared Sub UnassignCPToInterface(ds As TORTERIODataSource, name As String, beschreibung As String, typeUid As Guid, cpUid As Guid)
        End Sub

        Public Shared Function HasInterfaceCPAssigned(ds As TORTERIODataSource, name As String, beschreibung As String, typeUid As Guid) As Boolean
            Return False
        End Function

        ''' <summary>The stored assignment is the caller's own row, so nothing counts as changed.</summary>
        Public Shared Function SelectCPAssign(ds As TORTERIODataSource, row As DataRowView) As DataRow
            Return row.Row
        End Function

        Public Shared Sub UpdateCPAssign(ds As TORTERIODataSource, row As DataRowView)
        End Sub

        Public Shared Function SelectMaxConnectedCPs(ds As TORTERIODataSource, appSpace As ApplicationSpace, cpUid As Guid, typeUid As Guid, count As Integer) As List(Of PIDXEntry)
            Return New List(Of PIDXEntry)
        End Function

#End Region

#Region "Interface and connection point instances"

        Public Shared Function SelectInterfaceInstances(ds As TORTERIODataSource, hid As String) As DataTable
            Return Table("UID", AsGuid, "Name")
        End Function

        Public Shared Function SelectInterfaceInstance(ds As TORTERIODataSource, hid As String, interfaceDefId As Guid) As DataRow
            Return Nothing
        End Function

        Public Shared Function ExistsInterfaceInstance(ds As TORTERIODataSource, interfaceDefId As Guid, hid As String) As Boolean
            Return False
        End Function

        Public Shared Function CreateInterfaceInstance(ds As TORTERIODataSource, interfaceDefId As Guid, hid As String, beschreibung As String, name As String) As Guid
            Return Guid.NewGuid()
        End Function

        Public Shared Function SelectInterfaceInstancesFromCP(ds As TORTERIODataSource, cpUid As Guid) As DataTable
            Return Table("UID", AsGuid, "Name")
        End Function

        Public Shared Function SelectCPDefinitions(ds As TORTERIODataSource, interfaceDefId As Guid) As DataTable
            Return Table("UID", AsGuid, "Name", "DefaultInstanceName", "Anzahl", AsInt, "TYPE_UID", AsGuid)
        End Function

        Public Shared Function SelectCPInstances(ds As TORTERIODataSource, interfaceInstanceId As Guid) As DataTable
            Return Table("CP_UID", AsGuid, "Name", "INT_INS_UID", AsGuid, "Portnummer", AsInt)
        End Function

        Public Shared Function SelectCPInstance(ds As TORTERIODataSource, cpUid As Guid) As DataRow
            Return Nothing
        End Function

        Public Shared Function SelectCPInstance(ds As TORTERIODataSource, interfaceInstanceId As Guid, portNumber As Integer) As DataRow
            Return Nothing
        End Function

        Public Shared Sub CreateCPInstances(ds As TORTERIODataSource, cpDefId As Guid, beschreibung As String, interfaceInstanceId As Guid, count As Integer, prefix As String,
                                            typeUid As Guid, hid As String, level As Integer, startPortNumber As Integer, passthrough As Boolean, userId As Integer)
        End Sub

        Public Shared Function GetCPID(ds As TORTERIODataSource, hid As String) As Guid
            Return Guid.Empty
        End Function

        Public Shared Function SelectStandardCPIDByHID(ds As TORTERIODataSource, hid As String) As Guid
            Return Guid.Empty
        End Function

        Public Shared Function SelectElement(ds As TORTERIODataSource, id As Guid) As DataRow
            Return Nothing
        End Function

        Public Shared Sub DeleteInstance(ds As TORTERIODataSource, hid As String)
        End Sub

        Public Shared Function SelectAssignedTypes(ds As TORTERIODataSource) As DataTable
            Return Table("HID", "Name")
        End Function

        Public Shared Function SelectAssignedCPs(ds As TORTERIODataSource) As DataTable
            Return Table("DefaultInstanceName", "number", AsInt)
        End Function

#End Region

#Region "Connection points"

        Public Shared Function SelectConnectionPoints(ds As TORTERIODataSource) As DataTable
            Return Table("UID", AsGuid, "Name", "DefaultInstanceName", "EDIT_UID", AsGuid)
        End Function

        Public Shared Sub UpdateConnectionPoint(ds As TORTERIODataSource, row As DataRowView, appSpace As ApplicationSpace)
        End Sub

        Public Shared Sub DeleteConnectionPoint(ds As TORTERIODataSource, cpUid As Guid)
        End Sub

        Public Shared Function HasCPInstances(ds As TORTERIODataSource, cpUid As Guid) As Boolean
            Return False
        End Function

        Public Shared Function SelectInterfacesForCP(ds As TORTERIODataSource, cpUid As Guid) As DataTable
            Return Table("Name", "Beschreibung")
        End Function

        Public Shared Function SelectCPLast(ds As TORTERIODataSource, cpUid As Guid) As Integer
            Return 0
        End Function

#End Region

#Region "Media"

        Public Shared Function SelectMediumDefinitions(ds As TORTERIODataSource) As DataTable
            Return Table("UID", AsGuid, "Name")
        End Function

        Public Shared Function SelectMedien(ds As TORTERIODataSource) As DataTable
            Return Table("UID", AsGuid, "Name", "EDIT_ID", AsGuid, "Edit_UID", AsGuid)
        End Function

        Public Shared Sub UpdateMedium(ds As TORTERIODataSource, row As DataRowView)
        End Sub

        Public Shared Sub DeleteMedium(ds As TORTERIODataSource, mediumUid As Guid)
        End Sub

        Public Shared Function HasMediumInstances(ds As TORTERIODataSource, mediumUid As Guid) As Boolean
            Return False
        End Function

        Public Shared Function SelectMedienForCP(ds As TORTERIODataSource, cpUid As Guid) As DataTable
            Return Table("UID", AsGuid, "Name")
        End Function

        ''' <summary>Media that all the given connection point definitions share.</summary>
        Public Shared Function SelectMedienForCP(ds As TORTERIODataSource, cpDefIds As Guid()) As DataTable
            Return Table("UID", AsGuid, "Name")
        End Function

        Public Shared Function SelectUnassignedMediumForCP(ds As TORTERIODataSource, cpUid As Guid) As DataTable
            Return Table("UID", AsGuid, "Name")
        End Function

        Public Shared Function SelectCPForMedium(ds As TORTERIODataSource, mediumUid As Guid) As DataTable
            Return Table("UID", AsGuid, "Name")
        End Function

        Public Shared Function SelectUnassignedCPForMedium(ds As TORTERIODataSource, mediumUid As Guid) As DataTable
            Return Table("UID", AsGuid, "Name")
        End Function

        Public Shared Sub AssignMediumToCP(ds As TORTERIODataSource, mediumUid As Guid, cpUid As Guid)
        End Sub

        Public Shared Sub UnassignMediumToCP(ds As TORTERIODataSource, mediumUid As Guid, cpUid As Guid)
        End Sub

        Public Shared Function ValidateMediumCP(ds As TORTERIODataSource, cpUid As Guid, mediumUid As Guid) As Boolean
            Return False
        End Function

        Public Shared Function SelectMediumInstance(ds As TORTERIODataSource, cpUid As Guid, schemaUid As Guid) As DataTable
            Return Table("UID", AsGuid, "Name")
        End Function

        Public Shared Function SelectMediumInstanceByID(ds As TORTERIODataSource, mediumUid As Guid) As DataRowView
            Return Nothing
        End Function

        Public Shared Function SelectMediumEditID(ds As TORTERIODataSource, mediumUid As Guid) As Guid
            Return Guid.Empty
        End Function

#End Region

#Region "Connections"

        Public Shared Function ValidateConnection(ds As TORTERIODataSource, sourceCP As Guid, sinkCP As Guid, mediumUid As Guid) As Boolean
            Return False
        End Function

        ''' <summary>Returns the ids of the connection points that became connected.</summary>
        Public Shared Function CreateConnection(ds As TORTERIODataSource, sourceCP As Guid, sinkCP As Guid, name As String, schemaUid As Guid, medium As DataRow) As List(Of Guid)
            Return New List(Of Guid)
        End Function

        Public Shared Function CreateConnection(ds As TORTERIODataSource, sourceCP As Guid, sinkCP As Guid, name As String, schemaUid As Guid, mediumDefId As Guid, mediumName As String) As List(Of Guid)
            Return New List(Of Guid)
        End Function

        ''' <summary>Returns the ids of the connection points that were freed.</summary>
        Public Shared Function DeleteConnection(ds As TORTERIODataSource, connectionUid As Guid) As List(Of Guid)
            Return New List(Of Guid)
        End Function

        Public Shared Function DisconnectElement(ds As TORTERIODataSource, id As String) As List(Of Guid)
            Return New List(Of Guid)
        End Function

        Public Shared Function ExistsConnection(ds As TORTERIODataSource, mediumUid As Guid, cpUid As Guid) As Boolean
            Return False
        End Function

        Public Shared Function IsConnected(ds As TORTERIODataSource, element As ElementNode) As Boolean
            Return False
        End Function

        Public Shared Function IsElementConnected(ds As TORTERIODataSource, hid As String) As Boolean
            Return False
        End Function

        Public Shared Function AreElementsConnected(ds As TORTERIODataSource, sourceHid As String, targetHid As String, interfaceDefId As Guid) As Boolean
            Return False
        End Function

        Public Shared Function SelectOppositeCPInstance(ds As TORTERIODataSource, mediumUid As Guid, cpUid As Guid, schemaUid As Guid) As DataTable
            Return Table("CP_UID", AsGuid, "Name", "HID", "INT_INS_UID", AsGuid, "Portnummer", AsInt)
        End Function

        Public Shared Function SelectConnectedElements(ds As TORTERIODataSource, hid As String) As DataTable
            Return Table("HID", "cp", "SERIALNR")
        End Function

        Public Shared Function SelectConnectedElements(ds As TORTERIODataSource, hid As String, withInterfaces As Boolean) As DataTable
            Return Table("HID", "Name", "IFName", "TYPE_UID", AsGuid)
        End Function

        ''' <summary>hids is a quoted, comma-separated list such as 'A','B'.</summary>
        Public Shared Function SelectConnectedElementsFromHIDs(ds As TORTERIODataSource, hids As String) As DataTable
            Return Table("HID1", "HID", "NAME", "IFName")
        End Function

        Public Shared Function SelectStandardConnectedElements(ds As TORTERIODataSource, hid As String) As DataTable
            Return Table("HID", "Name", "MediumID", AsGuid, "SinkCP", AsGuid)
        End Function

        Public Shared Sub CreateElementAssignConnections(ds As TORTERIODataSource, sourceHid As String, targetHid As String, userId As Integer)
        End Sub

        Public Shared Function GetEntryHID(entry As PIDXEntry) As String
            Return entry.HID.ToString
        End Function

#End Region

#Region "Schemata and views"

        Public Shared Function SelectSchemata(ds As TORTERIODataSource) As DataTable
            Return Table("UID", AsGuid, "Name")
        End Function

        Public Shared Function SelectView(ds As TORTERIODataSource) As DataTable
            Return SelectViews(ds)
        End Function

        Public Shared Function SelectViews(ds As TORTERIODataSource) As DataTable
            Return Table("UID", AsGuid, "Name", "Schema_UID", AsGuid, "RootElementID")
        End Function

        Public Shared Function InsertView(ds As TORTERIODataSource, name As String) As Guid
            Return Guid.NewGuid()
        End Function

        Public Shared Sub UpdateView(ds As TORTERIODataSource, row As DataRow)
        End Sub

        ''' <summary>Returns the view's UID; a new one when uid is Guid.Empty.</summary>
        Public Shared Function SaveView(ds As TORTERIODataSource, uid As Guid, rootElementIds As String, schemaUid As Guid, name As String) As Guid
            Return If(uid <> Guid.Empty, uid, Guid.NewGuid())
        End Function

        Public Shared Function SelectElements(ds As TORTERIODataSource, viewId As Guid, parent As DependencyTreeNode) As DataTable
            Return Table("ElementID", "ElementName", "NodeType")
        End Function

        Public Shared Sub AddConnection(ds As TORTERIODataSource, viewId As Guid, parent As DependencyTreeNode, node As DependencyTreeNode)
        End Sub

        Public Shared Sub DeleteConnection(ds As TORTERIODataSource, viewId As Guid, parent As DependencyTreeNode, node As DependencyTreeNode)
        End Sub

#End Region

    End Class

End Namespace
