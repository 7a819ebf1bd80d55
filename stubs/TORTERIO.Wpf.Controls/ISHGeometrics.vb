''' <summary>Stand-in for the vendor's library, written for this module.</summary>
Namespace ISH.ISHGeometrics

    Public Structure ISHPoint

        Public Sub New(x As Double, y As Double)
            Me.X = x
            Me.Y = y
        End Sub

        Public Property X As Double
        Public Property Y As Double

    End Structure

End Namespace
