Imports System.Data.SqlClient

''' <summary>
''' The data access behind gda. Each call runs on the shared connection db, in the caller's
''' transaction when one is given, and opens db through Connect when it is closed.
''' </summary>
Public Class DataAccess

    Private Function NewCommand(ByVal lSql As String, ByVal lTrans As SqlTransaction) As SqlCommand
        If db Is Nothing OrElse db.State <> ConnectionState.Open Then Connect()
        Return New SqlCommand(lSql, db, lTrans)
    End Function

    Public Function GetRecords(ByVal lSql As String, Optional ByVal lTrans As SqlTransaction = Nothing) As SqlDataReader
        Return NewCommand(lSql, lTrans).ExecuteReader()
    End Function

    ''' <summary>
    ''' The first column of the first row, 0 when there is none or it is NULL. Callers ask while
    ''' their own reader is still open on db, which has no MARS, so this runs on a connection of
    ''' its own.
    ''' </summary>
    Public Function GetRecordsCount(ByVal lSql As String, Optional ByVal lTrans As SqlTransaction = Nothing) As Long
        If db Is Nothing OrElse db.State <> ConnectionState.Open Then Connect()
        Using lCon As New SqlConnection(db.ConnectionString)
            lCon.Open()
            Dim lValue As Object = New SqlCommand(lSql, lCon).ExecuteScalar()
            If lValue Is Nothing OrElse IsDBNull(lValue) Then Return 0
            Return lValue
        End Using
    End Function

    ''' <summary>
    ''' Runs a statement that returns no rows. The last argument, 0 or Nothing at every caller,
    ''' is not used.
    ''' </summary>
    Public Function InsertUpdateDeleteRecord(ByVal lSql As String, Optional ByVal lTrans As SqlTransaction = Nothing, Optional ByVal n As Integer = 0) As Integer
        Return NewCommand(lSql, lTrans).ExecuteNonQuery()
    End Function

    Public Function InsertUpdateDeleteRecord(ByVal lSql As String, ByVal n As Integer) As Integer
        Return InsertUpdateDeleteRecord(lSql, Nothing, n)
    End Function

    Public Function ExecuteDataTable(ByVal lSql As String) As DataTable
        Dim lDt As New DataTable
        Using lDa As New SqlDataAdapter(NewCommand(lSql, Nothing))
            lDa.Fill(lDt)
        End Using
        Return lDt
    End Function
End Class
