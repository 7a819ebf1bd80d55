' Code-behind for a dialog that lets the user pick one source and one sink connection point. The
' hosting dialog assigns ViewModel, which becomes the DataContext and hooks the view model's Ok
' event, so that OK and Cancel both end in CloseDialog. When the control loads, it puts the view
' model's Source and Sink objects in as the roots of two trees. Radio buttons in those trees then
' write the chosen ElementNode back into SourceCP or SinkCP.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class ConnectionPointSelector
    Implements Framework.Core.IDialogUIPart


    Public Event CloseDialog(sender As Object, e As EventArgs) Implements Framework.Core.IDialogUIPart.CloseDialog

    Private m_DialogResult As Boolean?
    Private m_CloseOnOK As Boolean

    Public Property CloseOnOK As Boolean Implements Framework.Core.IDialogUIPart.CloseOnOK
        Get
            Return m_CloseOnOK
        End Get
        Set(value As Boolean)
            m_CloseOnOK = value
        End Set
    End Property

    Sub DialogClosing(sender As Object, e As CancelEventArgs) Implements Framework.Core.IDialogUIPart.DialogClosing

    End Sub

    ''' <summary>
    ''' The getter takes the result from an IDialogViewModel and returns False for any other
    ''' DataContext. A value assigned here only lands in m_DialogResult, which the getter does not
    ''' return.
    ''' </summary>
    Public Property DialogResult As Boolean? Implements Framework.Core.IDialogUIPart.DialogResult
        Get
            If TypeOf (Me.ViewModel) Is Framework.Core.IDialogViewModel Then
                Return CType(Me.ViewModel, Framework.Core.IDialogViewModel).DialogResult
            Else
                Return False
            End If
        End Get
        Set(value As Boolean?)
            m_DialogResult = value
        End Set
    End Property

    Public Property ViewModel As Object Implements Framework.Core.IDialogUIPart.ViewModel
        Get
            Return Me.DataContext
        End Get
        Set(value As Object)
            ' Every assignment of an IDialogViewModel adds another Ok handler. Assigning the same
            ' view model twice would therefore raise CloseDialog twice for each Ok.
            Me.DataContext = value
            If TypeOf (value) Is Framework.Core.IDialogViewModel Then
                AddHandler CType(value, Framework.Core.IDialogViewModel).Ok, AddressOf OnOK
            End If
        End Set
    End Property

    Private Sub OnOK(sender As Object, e As EventArgs)
        RaiseEvent CloseDialog(Me, e)
    End Sub

    ''' <summary>
    ''' The handler ignores unchecked buttons. The group name "Source" sets SourceCP, and any other
    ''' group name sets SinkCP. The cast needs a ConnectionPointSelectorViewModel and throws
    ''' InvalidCastException for any other view model.
    ''' </summary>
    Private Sub RadioButton_Checked(sender As Object, e As RoutedEventArgs)
        If CType(sender, RadioButton).IsChecked Then
            If CType(sender, RadioButton).GroupName = "Source" Then
                CType(ViewModel, ConnectionPointSelectorViewModel).SourceCP = CType(CType(sender, RadioButton).DataContext, Framework.Core.Domain.CPS.ElementNode)
            Else
                CType(ViewModel, ConnectionPointSelectorViewModel).SinkCP = CType(CType(sender, RadioButton).DataContext, Framework.Core.Domain.CPS.ElementNode)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Cancel raises the same CloseDialog as OK. The caller tells the two apart only by the view
    ''' model's DialogResult.
    ''' </summary>
    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click
        RaiseEvent CloseDialog(Me, e)

    End Sub

    Private Sub ConnectionPointSelector_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Assigning Medium to itself runs that property's setter again with the current value.
        CType(Me.DataContext, ConnectionPointSelectorViewModel).Medium = CType(Me.DataContext, ConnectionPointSelectorViewModel).Medium
        ' The two tree roots are taken from the DataContext, so it must already be a
        ' ConnectionPointSelectorViewModel when Loaded fires.
        trvSource.Data.AddRootItem(CType(Me.DataContext, ConnectionPointSelectorViewModel).Source)
        trvSink.Data.AddRootItem(CType(Me.DataContext, ConnectionPointSelectorViewModel).Sink)
    End Sub
End Class
