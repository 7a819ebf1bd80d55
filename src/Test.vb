''' <summary>
''' Declares a public class with no members and no behavior.
''' </summary>
Public Class Test

End Class
