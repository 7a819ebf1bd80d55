''' <summary>Stand-in for the vendor's library, written for this module.</summary>
Imports TORTERIO.Security
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL

    ''' <summary>The vendor's site layer; here there is no data behind it.</summary>
    Public NotInheritable Class FMLiegenschaftsLayer

        Private Sub New()
        End Sub

        Public Shared Function SelectLiegList(ds As TORTERIODataSource, onlyActive As Boolean, provider As SecurityProperty) As DataTable
            Dim table As New DataTable()
            table.Columns.Add("LIEGID", GetType(String))
            table.Columns.Add("NAME", GetType(String))
            Return table
        End Function

        ''' <summary>The name of an unknown site is its ID.</summary>
        Public Shared Function GetLiegDaten(ds As TORTERIODataSource, liegId As String, withAddress As Boolean, withNumber As Boolean) As String
            Return liegId
        End Function

    End Class

    ''' <summary>The vendor's object layer; here there is no data behind it.</summary>
    Public NotInheritable Class FMObjektLayer

        Private Sub New()
        End Sub

        Public Shared Function SelectObjektList(ds As TORTERIODataSource, onlyActive As Boolean, liegId As Object, provider As SecurityProperty) As DataTable
            Dim table As New DataTable()
            table.Columns.Add("RKV_ID", GetType(String))
            table.Columns.Add("OBJ_NAME", GetType(String))
            Return table
        End Function

        ''' <summary>The name of an unknown object is its ID.</summary>
        Public Shared Function GetObjektDaten(ds As TORTERIODataSource, objektId As Object, withAddress As Boolean) As String
            Return objektId.ToString()
        End Function

    End Class

End Namespace
