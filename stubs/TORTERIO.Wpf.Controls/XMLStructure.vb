''' <summary>Stand-in for the vendor's library, written for this module.</summary>
Namespace TORTERIO.XMLStructure

    ''' <summary>The vendor's database access; here there is no database behind it.</summary>
    Public Class TORTERIODataSource

        Private m_InTransaction As Boolean

        Public Function RunQuery(query As String) As DataTable
            Return New DataTable()
        End Function

        Public Function ExcecuteNonQuery(query As String) As Integer
            Return 0
        End Function

        Public Function ExcecuteNonQuery(query As String, parameters As System.Data.Common.DbParameter()) As Integer
            Return 0
        End Function

        Public Function GetNewParameter(name As String, value As Object) As System.Data.Common.DbParameter
            Return New System.Data.SqlClient.SqlParameter(name, value)
        End Function

        Public Sub BeginTransaction()
            m_InTransaction = True
        End Sub

        Public Sub CommitTransaction()
            If Not m_InTransaction Then Throw New InvalidOperationException("No transaction has been started.")
            m_InTransaction = False
        End Sub

        Public Sub RollbackTransaction()
            If Not m_InTransaction Then Throw New InvalidOperationException("No transaction has been started.")
            m_InTransaction = False
        End Sub

    End Class

End Namespace
