Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' A list control to display selected elements.
''' </summary>
Public Partial Class ElementAssignsList
    ''' <summary>
    ''' Registered as a dependency property so XAML can bind or style it. The default Visible
    ''' shows deletion unless a parent sets otherwise.
    ''' </summary>
    Public Shared ReadOnly DeleteVisibilityProperty As DependencyProperty = _
        DependencyProperty.Register("DeleteVisibility", _
                                    GetType(Visibility), GetType(ElementAssignsList), _
                                    New PropertyMetadata(Visibility.Visible))

    ''' <summary>
    ''' Gets or sets the deletion visibility state.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property DeleteVisibility() As Visibility
        Get
            ' GetValue returns Object, but the registration fixes the stored type to
            ' Visibility, so the conversion holds.
            Return GetValue(DeleteVisibilityProperty)
        End Get
        Set(ByVal value As Visibility)
            SetValue(DeleteVisibilityProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Creates a new instance.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        InitializeComponent()
    End Sub

End Class
