''' <summary>Stand-in for the vendor's library, written for this module.</summary>
Namespace TORTERIO

    Public NotInheritable Class LogHandler

        Private Sub New()
        End Sub

        Public Shared Sub ShowError(type As Type, message As String, ex As Exception)
            LogError(type, message, ex)
            System.Windows.MessageBox.Show(message, "Fehler", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
        End Sub

        Public Shared Sub LogError(type As Type, message As String, ex As Exception)
            If ex Is Nothing Then
                Trace.TraceError("{0}: {1}", type.FullName, message)
            Else
                Trace.TraceError("{0}: {1}{2}{3}", type.FullName, message, Environment.NewLine, ex.ToString())
            End If
        End Sub

    End Class

End Namespace
