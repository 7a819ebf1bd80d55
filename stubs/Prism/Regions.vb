''' <summary>Stand-in for the Prism library's region types, written for this module.</summary>
Imports System.Collections.Generic

Namespace Microsoft.Practices.Prism.Regions

    Public Interface IRegionManager
        ReadOnly Property Regions As IEnumerable(Of IRegion)
    End Interface

    Public Interface IRegion
        ReadOnly Property Name As String
        ReadOnly Property Views As IViewsCollection
        Function Add(view As Object) As IRegionManager
        Sub Remove(view As Object)
        Property RegionManager As IRegionManager
    End Interface

    Public Interface IViewsCollection
        Inherits IEnumerable(Of Object)

        Function Contains(value As Object) As Boolean
    End Interface

    Public Interface IRegionViewRegistry
    End Interface

    ''' <summary>
    ''' Empty here, unlike Prism's registry, which records view types by region name.
    ''' </summary>
    Public Class RegionViewRegistry
        Implements IRegionViewRegistry
    End Class

End Namespace
