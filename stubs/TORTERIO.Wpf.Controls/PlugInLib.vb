''' <summary>Stand-in for the vendor's library, written for this module.</summary>
Namespace TORTERIO.PlugInLib

    Public Class PlugInManager
    End Class

End Namespace
