''' <summary>
''' Holds only an empty grid; no behaviour beyond generated initialization.
''' </summary>
Public Class NewDefinition

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub
End Class
