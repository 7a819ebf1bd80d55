''' <summary>Stand-in for the vendor's library, written for this module.</summary>
Imports System.Windows
Imports System.Windows.Input
Namespace TORTERIO.Wpf.Controls.VTreeView

    ''' <summary>Starts a drag with the value of a dependency property of the source.</summary>
    Public NotInheritable Class DragDropHandler

        Private Sub New()
        End Sub

        ''' <summary>
        ''' When the left button is pressed on source and the mouse moves past the system drag distance,
        ''' the value of dataProperty is dragged if it is an instance of one of dataTypes; it is put into
        ''' the data object under every one of those types it is an instance of.
        ''' </summary>
        Public Shared Sub Register(source As UIElement, dataProperty As DependencyProperty, allowMultiple As Boolean, effects As DragDropEffects, ParamArray dataTypes As Type())
            Dim start As Point? = Nothing

            AddHandler source.PreviewMouseLeftButtonDown,
                Sub(sender As Object, e As MouseButtonEventArgs)
                    start = e.GetPosition(source)
                End Sub

            AddHandler source.PreviewMouseMove,
                Sub(sender As Object, e As MouseEventArgs)
                    If Not start.HasValue Then Return
                    If e.LeftButton <> MouseButtonState.Pressed Then
                        start = Nothing
                        Return
                    End If
                    Dim moved As Vector = e.GetPosition(source) - start.Value
                    If Math.Abs(moved.X) <= SystemParameters.MinimumHorizontalDragDistance AndAlso
                       Math.Abs(moved.Y) <= SystemParameters.MinimumVerticalDragDistance Then Return
                    start = Nothing

                    Dim value As Object = source.GetValue(dataProperty)
                    Dim data As New DataObject()
                    Dim found As Boolean = False
                    For Each t As Type In dataTypes
                        If t.IsInstanceOfType(value) Then
                            data.SetData(t, value)
                            found = True
                        End If
                    Next
                    If found Then DragDrop.DoDragDrop(source, data, effects)
                End Sub
        End Sub

    End Class

End Namespace
