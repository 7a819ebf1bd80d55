Imports TORTERIO.XMLStructure
Imports Xunit

''' <summary>
''' A row added with the New command has no UID until the grid stores it, so nothing can be
''' assigned to it yet.
''' </summary>
Public Class AssignCommandsTests

    <Fact>
    Public Sub Medien_NewMediumRow_CannotBeAssignedConnectionPoints()
        Dim vm As New Verkabelung.MedienViewModel(New TORTERIODataSource())

        vm.CommandNewMedium.Execute(Nothing)
        vm.SelectedMedium = vm.Medien(vm.Medien.Count - 1)

        Assert.False(vm.CommandCPAssign.CanExecute(Nothing))
    End Sub

    <Fact>
    Public Sub ConnectionPoints_NewPointRow_CannotBeAssignedMedia()
        Dim vm As New Verkabelung.ConnectionPointsViewModel(New TORTERIODataSource())

        vm.CommandNewCP.Execute(Nothing)
        vm.SelectedCP = vm.ConnectionPoints(vm.ConnectionPoints.Count - 1)

        Assert.False(vm.CommandMediumAssign.CanExecute(Nothing))
    End Sub

End Class
