Imports Microsoft.Practices.Prism.Events
Imports TORRANOR.Framework.Core
Imports TORTERIO.XMLStructure
Imports Xunit

''' <summary>
''' Registers the module's commands into a fresh ApplicationSpace and looks each one up by name.
''' </summary>
Public Class CommandsTests

    <Fact>
    Public Sub RegisterCommands_RegistersTheFiveCommandsWithTheirTexts()
        Dim appSpace As New ApplicationSpace(New EventAggregator())

        Verkabelung.Commands.RegisterCommands(New TORTERIODataSource(), appSpace)

        ' Command names mapped to their German display texts; only these five are checked, not how
        ' many commands exist in total.
        Dim expected As New Dictionary(Of String, String) From {
            {"Verkabelung_Reports", "Berichte"},
            {"Verkabelung_Verwaltung", "Beziehungsverwaltung"},
            {"Verkabelung_Delete_Instance", "Instanz löschen"},
            {"Verkabelung_CleanDoubleCP", "Doppelte Connectionpoints bereinigen"},
            {"Verkabelung_CreateSchraenke", "Schränke anlegen"}}
        For Each pair In expected
            Dim command As UICommand = appSpace.GetCommand(pair.Key)
            Assert.NotNull(command)
            ' A command must report the same Name it was looked up under.
            Assert.Equal(pair.Key, command.Name)
            Assert.Equal(pair.Value, command.Text)
        Next
    End Sub

End Class
