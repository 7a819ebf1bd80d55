' Defines the command keys of the cabling module and registers them with the application space.
' RegisterCommands hands each key, together with two German display texts, to
' InsertAndRegisterCommand on the given data source, so it must run after both objects exist.
Imports TORRANOR.Framework.Core
Imports System.Reflection
Imports TORRANOR.Framework.Core.Base
Imports TORRANOR.Framework.Core.Domain

Public Structure Commands

    ''' <summary>
    ''' These are Shared fields, not constants, so reassigning one before RegisterCommands runs
    ''' changes the key that gets registered.
    ''' </summary>
    Public Shared Verkabelung_Reports As String = "Verkabelung_Reports"
    Public Shared Verkabelung_Verwaltung As String = "Verkabelung_Verwaltung"
    Public Shared Verkabelung_Delete_Instance As String = "Verkabelung_Delete_Instance"
    Public Shared Verkabelung_CleanDoubleCP As String = "Verkabelung_CleanDoubleCP"
    Public Shared Verkabelung_CreateSchraenke As String = "Verkabelung_CreateSchraenke"

    Public Shared Sub RegisterCommands(ds As TORTERIO.XMLStructure.TORTERIODataSource, appSpace As ApplicationSpace)
        With appSpace

            ' Each call passes the same data source first, then the key and then its two texts.
            ' Several commands repeat one text for both.
            .InsertAndRegisterCommand(ds, Verkabelung_Reports, "Berichte", "Berichte Verkabelung")
            .InsertAndRegisterCommand(ds, Verkabelung_Verwaltung, "Beziehungsverwaltung", "Beziehungsverwaltung")
            .InsertAndRegisterCommand(ds, Verkabelung_Delete_Instance, "Instanz löschen", "Instanz löschen")
            .InsertAndRegisterCommand(ds, Verkabelung_CleanDoubleCP, "Doppelte Connectionpoints bereinigen", "Doppelte Connectionpoints bereinigen")
            .InsertAndRegisterCommand(ds, Verkabelung_CreateSchraenke, "Schränke anlegen", "Schränke anlegen")

        End With

    End Sub

End Structure
