''' <summary>
''' Stand-in for the host program's framework (TORRANOR.Framework.Core), written for this module
''' from its callers: object entries, their hierarchical IDs and the element data layer. There is
''' no database behind it: a select finds nothing, a create returns a new Guid.
''' </summary>
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports TORTERIO.Wpf.Controls.VTreeView
Imports TORTERIO.XMLStructure
Imports Unity

Namespace TORRANOR.Framework.Core

    ''' <summary>
    ''' A hierarchical ID whose levels are separated by "-": "A-1" is the child of "A".
    ''' </summary>
    Public Class HID
        Private ReadOnly m_Value As String

        Public Sub New(value As String)
            m_Value = value
        End Sub

        ''' <summary>
        ''' The number of levels above this one; a top-level HID has level 0.
        ''' </summary>
        Public ReadOnly Property Level As Integer
            Get
                Return m_Value.Split("-"c).Length - 1
            End Get
        End Property

        Public ReadOnly Property Parent As HID
            Get
                Return New HID(GetHIDParent(m_Value))
            End Get
        End Property

        Public Shared Function GetHIDParent(hid As String) As String
            Dim i As Integer = hid.LastIndexOf("-"c)
            Return If(i < 0, String.Empty, hid.Substring(0, i))
        End Function

        Public Overrides Function ToString() As String
            Return m_Value
        End Function

        Public Shared Widening Operator CType(hid As HID) As String
            Return hid.m_Value
        End Operator

        Public Shared Widening Operator CType(value As String) As HID
            Return New HID(value)
        End Operator
    End Class

    Public Enum PIDXEntryState
        Displayed = 0
        RemoteCreated = 1
    End Enum

    Public Class PIDXEntry
        Public Sub New(uid As String, hid As String, hidTypeId As Integer, typeId As Guid, name As String, serialNr As String, childs As Integer, state As PIDXEntryState, level As Integer, parent As PIDXEntry)
            GUID = New Guid(uid)
            Me.HID = New HID(hid)
            Me.TypeId = typeId
            Me.Name = name
            Me.SerialNr = serialNr
        End Sub

        Public ReadOnly Property GUID As Guid
        Public ReadOnly Property HID As HID
        Public ReadOnly Property TypeId As Guid
        Public ReadOnly Property Name As String
        Public ReadOnly Property SerialNr As String
    End Class

    ''' <summary>
    ''' An entry shown through a view; OriginalHID is the HID of the entry it shows.
    ''' </summary>
    Public Class PIDXViewEntry
        Inherits PIDXEntry

        Public Sub New(uid As String, hid As String, typeId As Guid, name As String, originalHID As String)
            MyBase.New(uid, hid, 0, typeId, name, String.Empty, 0, PIDXEntryState.Displayed, 0, Nothing)
            Me.OriginalHID = originalHID
        End Sub

        Public ReadOnly Property OriginalHID As String
    End Class

    ''' <summary>
    ''' An entry as a node of the object tree.
    ''' </summary>
    Public Class PIDXNode
        Inherits TreeNode

        Public Sub New(entry As PIDXEntry)
            PIDXElement = entry
            Name = entry.Name
        End Sub

        Public ReadOnly Property PIDXElement As PIDXEntry

        Public ReadOnly Property HID As String
            Get
                Return PIDXElement.HID.ToString
            End Get
        End Property
    End Class

    Public Class SingleEntryCommandParameter
        Public Sub New(hid As HID, guid As Guid, entry As PIDXEntry)
            Me.HID = hid
            PIDXEntry = entry
        End Sub

        Public ReadOnly Property HID As HID
        Public ReadOnly Property PIDXEntry As PIDXEntry
    End Class

    ''' <summary>
    ''' IDs of the types, definitions and schema the cabling functions create and look for.
    ''' </summary>
    Public NotInheritable Class FixedGUIDs
        Public Shared ReadOnly IT_CPRJ45TypeID As New Guid("f41cafee-6bd6-4a76-836c-dfeeea45f3bc")
        Public Shared ReadOnly IT_DoseTypeID As New Guid("c554a7bb-1f2b-406a-93fa-f9a809162e97")
        Public Shared ReadOnly IT_NetworkInterface_DefID As New Guid("74260386-9110-4d42-8149-5fabc4436fa2")
        Public Shared ReadOnly IT_PatchPanelTypeID As New Guid("8aa1c930-b74e-4e72-ada8-0d4aa5fbb300")
        Public Shared ReadOnly IT_SchrankTypeID As New Guid("bdc899a8-c40c-4046-bbca-3aa77cb96859")
        Public Shared ReadOnly IT_SwitchModul24TypeID As New Guid("2d7a8527-3ac9-46be-be97-71a46dc0d092")
        Public Shared ReadOnly IT_SwitchModul48TypeID As New Guid("8fa80127-d0ab-4333-8e02-216938c1b084")
        Public Shared ReadOnly IT_SwitchTypeID As New Guid("008263ce-01f8-49f7-8048-b2bad562048a")
        Public Shared ReadOnly Standard_Zuweisung_CP_DefID As New Guid("815a8fcc-e011-4ff7-af2e-713b4e1a9160")
        Public Shared ReadOnly Standard_Zuweisung_CP_TypeID As New Guid("f6c8003d-31c1-4969-b839-6476e028817e")
        Public Shared ReadOnly Standard_Zuweisung_Interface_DefID As New Guid("6f38126f-e1ad-472a-860d-45c675f25a36")
        Public Shared ReadOnly Standard_Zuweisung_Medium_DefID As New Guid("da3829bc-8a27-4ca8-8515-c24b1c3a8c18")
        Public Shared ReadOnly Standard_Zuweisung_Schema As New Guid("a0de5d21-2171-46aa-a304-8778f4925ed4")
    End Class

    Public NotInheritable Class DataElements

        Public Shared Function SelectElement(ds As TORTERIODataSource, hid As HID, Optional filter As String = "") As PIDXEntry
            Return Nothing
        End Function

        ''' <summary>
        ''' The entry's full row; it carries the entry's own values.
        ''' </summary>
        Public Shared Function SelectFullElement(ds As TORTERIODataSource, entry As PIDXEntry) As DataRow
            Dim row As DataRow = ElementTable().NewRow()
            If entry IsNot Nothing Then
                row("HID") = entry.HID.ToString
                row("NAME") = entry.Name
                row("TYPE_UID") = entry.TypeId
            End If
            Return row
        End Function

        Public Shared Function SelectElementsByParent(ds As TORTERIODataSource, appSpace As ApplicationSpace, filter As String, recursive As Boolean, parent As PIDXEntry) As DataTable
            Return ElementTable()
        End Function

        ''' <summary>
        ''' The elements of a type, with a column for each of the type's fields.
        ''' </summary>
        Public Shared Function SelectAllFullElements(ds As TORTERIODataSource, appSpace As ApplicationSpace, typeId As Guid) As DataTable
            Dim table As DataTable = ElementTable()
            If appSpace.ObjectTypes.ContainsKey(typeId) Then
                For Each field As String In appSpace.ObjectTypes(typeId).Fields.Keys
                    If Not table.Columns.Contains(field) Then table.Columns.Add(field)
                Next
            End If
            Return table
        End Function

        Public Shared Function InsertElement(ds As TORTERIODataSource, hid As String, typeId As Guid, name As String, description As String, userUid As Guid) As Guid
            Return Guid.NewGuid()
        End Function

        Private Shared Function ElementTable() As DataTable
            Dim table As New DataTable
            table.Columns.Add("HID")
            table.Columns.Add("NAME")
            table.Columns.Add("TYPE_UID", GetType(Guid))
            Return table
        End Function

    End Class

    Public NotInheritable Class DataTypes
        Public Shared Function SelectAllEdits(ds As TORTERIODataSource) As DataTable
            Dim table As New DataTable
            table.Columns.Add("EDIT_UID", GetType(Guid))
            table.Columns.Add("NAME")
            Return table
        End Function
    End Class

    ''' <summary>
    ''' Images assigned to objects, kept in memory for the running program.
    ''' </summary>
    Public NotInheritable Class DataImages
        Private Shared ReadOnly m_Images As New Dictionary(Of Guid, DataImage)

        Public Shared Function InsertAndAssignImage(ds As TORTERIODataSource, container As IUnityContainer, fileName As String, tableName As String, key As String) As Guid
            Dim uid As Guid = Guid.NewGuid()
            m_Images.Add(uid, New DataImage(New BitmapImage(New Uri(fileName))))
            Return uid
        End Function

        Public Shared Function SelectImage(ds As TORTERIODataSource, uid As Guid) As DataImage
            Dim image As DataImage = Nothing
            m_Images.TryGetValue(uid, image)
            Return image
        End Function
    End Class

    Public Class DataImage
        Public Sub New(image As ImageSource)
            Me.Image = image
        End Sub

        Public ReadOnly Property Image As ImageSource
    End Class

End Namespace
