''' <summary>Stand-in for the Prism library's module types, written for this module.</summary>
Namespace Microsoft.Practices.Prism.Modularity

    Public Interface IModule
        Sub Initialize()
    End Interface

    <AttributeUsage(AttributeTargets.Class, AllowMultiple:=False)>
    Public NotInheritable Class ModuleAttribute
        Inherits Attribute

        Public Property ModuleName As String
        Public Property OnDemand As Boolean
    End Class

End Namespace
