''' <summary>Stand-in for the vendor's library, written for this module.</summary>
Namespace ISH.ISH2DEngine.ISHGraphObjects

    ''' <summary>A drawing object of the vendor's drawing engine; here only its data.</summary>
    Public Class ISHGBase

        Public Property HID As String
        Public Property RKVId As String
        Public Property X As Double
        Public Property Y As Double

    End Class

    Public Class ISHGIcon
        Inherits ISHGBase

        Public Property Scaled As Boolean
        Public Property Scale As Double
        Public Property Height As Double
        Public Property Width As Double

    End Class

    Public Class ISHGGroupInstance
        Inherits ISHGBase
    End Class

End Namespace
