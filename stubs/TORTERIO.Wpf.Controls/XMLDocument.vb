''' <summary>Stand-in for the vendor's library, written for this module.</summary>
Imports ISH.ISH2DEngine.ISHDocuments

Namespace ISH.XMLStructure.XMLDocument

    Public Class XMLDoc

        Public Shared Property CurrentXMLDoc As XMLDoc = New XMLDoc()

        Public Property GraphDoc As ISHGDocument = New ISHGDocument()

    End Class

End Namespace
