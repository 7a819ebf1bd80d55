' Shows a caller-supplied DataView in the dgTypes grid and exposes the rows the user selects
' there. OK sets the result to true on both this part and its AssignSelectorViewModel, then raises
' the close event. Cancel raises the close event without setting any result, so the caller should
' read SelectedTypes only after a true result.
Imports TORRANOR.Framework.Core
Imports TORTERIO

Public Class AssignSelector
    Inherits DialogUIPart

    Public Property Types() As Data.DataView
        Get
            Return dgTypes.ItemsSource
        End Get
        Set(value As Data.DataView)
            dgTypes.ItemsSource = value
        End Set
    End Property

    Public ReadOnly Property SelectedTypes As System.Collections.IList
        Get
            Return dgTypes.SelectedItems
        End Get
    End Property

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        ViewModel = New AssignSelectorViewModel()

    End Sub

    Private Sub cmdOK_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        Try
            m_DialogResult = True
            CType(ViewModel, AssignSelectorViewModel).DialogResult = True
            RaiseDialogCloseEvent(Me, EventArgs.Empty)

        Catch ex As Exception
            ' A failure while closing is shown to the user and not rethrown, so the dialog stays
            ' open.
            LogHandler.ShowError(GetType(AssignSelector), ex.Message, ex)
        End Try


    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        RaiseDialogCloseEvent(Me, EventArgs.Empty)

    End Sub

End Class
