' Dialog part with three tabs whose contents, the Interfaces, ConnectionPoints and Medien views,
' are resolved from the Unity container when the dialog loads. OK sets the dialog result to true
' before raising the close event; Cancel closes without setting it.
Imports TORRANOR.Framework.Core
Imports Unity

Public Class Verwaltung
    Inherits DialogUIPart

    Private m_Container As IUnityContainer

    Public Sub New(Container As IUnityContainer)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        m_Container = Container


    End Sub

    Private Sub cmdOK_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        m_DialogResult = True
        RaiseDialogCloseEvent(Me, EventArgs.Empty)

    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        RaiseDialogCloseEvent(Me, EventArgs.Empty)

    End Sub

    Private Sub Verwaltung_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        ' The views are resolved here rather than in the constructor, so they are only built once
        ' the dialog is loaded.
        tabInterfaces.Content = m_Container.Resolve(Of Interfaces)()
        tabCP.Content = m_Container.Resolve(Of ConnectionPoints)()
        tabMedien.Content = m_Container.Resolve(Of Medien)()

    End Sub
End Class
