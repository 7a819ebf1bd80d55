''' <summary>
''' Stand-in for the host program's framework (TORRANOR.Framework.Core), written for this module
''' from its callers: dialog parts, their view models and the dialog window that shows them.
''' </summary>
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports TORTERIO.XMLStructure
Imports Unity

Namespace TORRANOR.Framework.Core

    Public Interface IUIPart
        Property ViewModel As Object
    End Interface

    Public Interface IDialogUIPart
        Inherits IUIPart
        Event CloseDialog As EventHandler
        Property CloseOnOK As Boolean
        Property DialogResult As Boolean?
        Sub DialogClosing(sender As Object, e As CancelEventArgs)
    End Interface

    Public Interface IDialogViewModel
        Event Ok As EventHandler
        ReadOnly Property DialogResult As Boolean?
    End Interface

    ''' <summary>
    ''' A control shown in an FDialog; its view model is its DataContext.
    ''' </summary>
    Public Class DialogUIPart
        Inherits UserControl
        Implements IDialogUIPart

        Protected m_DialogResult As Boolean?

        Public Event CloseDialog As EventHandler Implements IDialogUIPart.CloseDialog

        Public Property CloseOnOK As Boolean Implements IDialogUIPart.CloseOnOK

        Public Property DialogResult As Boolean? Implements IDialogUIPart.DialogResult
            Get
                Return m_DialogResult
            End Get
            Set(value As Boolean?)
                m_DialogResult = value
            End Set
        End Property

        Public Property ViewModel As Object Implements IUIPart.ViewModel
            Get
                Return DataContext
            End Get
            Set(value As Object)
                DataContext = value
            End Set
        End Property

        Public Overridable Sub DialogClosing(sender As Object, e As CancelEventArgs) Implements IDialogUIPart.DialogClosing
        End Sub

        Protected Sub RaiseDialogCloseEvent(sender As Object, e As EventArgs)
            RaiseEvent CloseDialog(sender, e)
        End Sub

    End Class

    Public Class DialogViewModel
        Implements IDialogViewModel, INotifyPropertyChanged

        Protected m_ds As TORTERIODataSource
        Protected m_DialogResult As Boolean?

        Public Event Ok As EventHandler Implements IDialogViewModel.Ok
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Private ReadOnly Property Result As Boolean? Implements IDialogViewModel.DialogResult
            Get
                Return m_DialogResult
            End Get
        End Property

        Protected Sub RaiseOKEvent(sender As Object, e As EventArgs)
            RaiseEvent Ok(sender, e)
        End Sub

        Protected Sub OnPropertyChanged(name As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        End Sub

    End Class

    ''' <summary>
    ''' The host's dialog window. It shows its part and closes when the part asks; shown with
    ''' ShowDialog, it returns the part's DialogResult.
    ''' </summary>
    Public Class FDialog
        Inherits Window

        Private m_Modal As Boolean

        Public ReadOnly Property UIPart As IDialogUIPart

        Private Sub New(title As String, part As IDialogUIPart)
            Me.Title = title
            UIPart = part
            Content = part
            AddHandler part.CloseDialog, AddressOf OnCloseDialog
            AddHandler Closing, AddressOf part.DialogClosing
        End Sub

        Public Shared Function CreateDialog(Of TPart As IDialogUIPart)(title As String, container As IUnityContainer) As FDialog
            Return New FDialog(title, container.Resolve(Of TPart)())
        End Function

        Public Shared Function CreateDialog(Of TPart As IDialogUIPart, TViewModel)(title As String, container As IUnityContainer, closeOnOK As Boolean) As FDialog
            Dim part As TPart = container.Resolve(Of TPart)()
            part.CloseOnOK = closeOnOK
            part.ViewModel = container.Resolve(Of TViewModel)()
            Return New FDialog(title, part)
        End Function

        Public Shadows Function ShowDialog() As Boolean?
            m_Modal = True
            Return MyBase.ShowDialog()
        End Function

        Private Sub OnCloseDialog(sender As Object, e As EventArgs)
            If m_Modal AndAlso UIPart.DialogResult.HasValue Then
                DialogResult = UIPart.DialogResult
            Else
                Close()
            End If
        End Sub

    End Class

    ''' <summary>
    ''' The host's reports dialog; the reports themselves are not part of this stand-in.
    ''' </summary>
    Public Class Reports
        Inherits DialogUIPart
    End Class

End Namespace
