' Stand-in for the framework's data-access class (the maker's framework is not to be had).
' It keeps one SQLite connection, and at most one open transaction, per key (strUnqID), so every
' call of a request that passes the same key works on the same connection and transaction.
Imports Microsoft.Data.Sqlite

Namespace TTDataAccess.FRW.TTDataAccess
Public Class DAComCon
    ''' <summary>
    ''' Same values as System.Data.IsolationLevel, so callers may pass either.
    ''' </summary>
    Public Enum UdtTransactionLevel
        ReadCommitted = IsolationLevel.ReadCommitted
        Serializable = IsolationLevel.Serializable
    End Enum

    Private Shared ReadOnly Connections As New Dictionary(Of String, SqliteConnection)
    Private Shared ReadOnly Transactions As New Dictionary(Of String, SqliteTransaction)

    ''' <summary>
    ''' Opens a connection under the key; a connection already open under it is kept.
    ''' </summary>
    Public Function FuncCreateConnection(ByVal strUnqID As String, ByVal strConn As String) As Boolean
        SyncLock Connections
            If Not Connections.ContainsKey(strUnqID) Then
                Dim cn As New SqliteConnection(strConn)
                cn.Open()
                Connections(strUnqID) = cn
            End If
        End SyncLock
        Return True
    End Function

    Public Function FuncBeginTransaction(ByVal strUnqID As String, ByVal Level As UdtTransactionLevel) As Boolean
        SyncLock Connections
            If Transactions.ContainsKey(strUnqID) Then Return False
            Transactions(strUnqID) = FnConnection(strUnqID).BeginTransaction(CType(Level, IsolationLevel))
        End SyncLock
        Return True
    End Function

    Public Function FuncCommitTransaction(ByVal strUnqID As String) As Boolean
        Return FnEndTransaction(strUnqID, True)
    End Function

    ''' <summary>
    ''' Does nothing when no transaction is open under the key.
    ''' </summary>
    Public Function FuncRollbackTransaction(ByVal strUnqID As String) As Boolean
        Return FnEndTransaction(strUnqID, False)
    End Function

    ''' <summary>
    ''' Rolls back a transaction still open and closes the connection; does nothing when none is
    ''' open under the key.
    ''' </summary>
    Public Function FuncCloseConnection(ByVal strUnqID As String) As Boolean
        If strUnqID Is Nothing Then Return False
        FnEndTransaction(strUnqID, False)
        SyncLock Connections
            Dim cn As SqliteConnection = Nothing
            If Not Connections.TryGetValue(strUnqID, cn) Then Return False
            Connections.Remove(strUnqID)
            cn.Dispose()
        End SyncLock
        Return True
    End Function

    ''' <summary>
    ''' Runs a query on the key's connection and transaction. The values are bound in order to
    ''' the parameters @0, @1, ...; every cell comes back as text (NULL as DBNull).
    ''' </summary>
    Public Function FuncExecQuery(ByVal strUnqID As String, ByVal strSQL As String, ByVal ParamArray Values() As Object) As DataSet
        Dim ds As New DataSet
        Dim dt As DataTable = ds.Tables.Add("Table")
        Using cmd = FnCommand(strUnqID, strSQL, Values), rd = cmd.ExecuteReader()
            For i = 0 To rd.FieldCount - 1
                dt.Columns.Add(rd.GetName(i), GetType(String))
            Next
            While rd.Read()
                Dim dr = dt.NewRow()
                For i = 0 To rd.FieldCount - 1
                    If Not rd.IsDBNull(i) Then dr(i) = Convert.ToString(rd.GetValue(i), Globalization.CultureInfo.InvariantCulture)
                Next
                dt.Rows.Add(dr)
            End While
        End Using
        Return ds
    End Function

    ''' <summary>
    ''' Runs a statement as FuncExecQuery does and returns the number of rows it changed.
    ''' </summary>
    Public Function FuncExecNonQuery(ByVal strUnqID As String, ByVal strSQL As String, ByVal ParamArray Values() As Object) As Integer
        Using cmd = FnCommand(strUnqID, strSQL, Values)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    Private Function FnCommand(ByVal strUnqID As String, ByVal strSQL As String, ByVal Values() As Object) As SqliteCommand
        Dim cmd As SqliteCommand
        SyncLock Connections
            cmd = FnConnection(strUnqID).CreateCommand()
            Dim tx As SqliteTransaction = Nothing
            If Transactions.TryGetValue(strUnqID, tx) Then cmd.Transaction = tx
        End SyncLock
        cmd.CommandText = strSQL
        For i = 0 To Values.Length - 1
            cmd.Parameters.AddWithValue("@" & i, If(Values(i), DBNull.Value))
        Next
        Return cmd
    End Function

    Private Function FnConnection(ByVal strUnqID As String) As SqliteConnection
        Dim cn As SqliteConnection = Nothing
        If Not Connections.TryGetValue(strUnqID, cn) Then
            Throw New InvalidOperationException("No connection is open under the key '" & strUnqID & "'.")
        End If
        Return cn
    End Function

    Private Function FnEndTransaction(ByVal strUnqID As String, ByVal blnCommit As Boolean) As Boolean
        Dim tx As SqliteTransaction = Nothing
        SyncLock Connections
            If strUnqID Is Nothing OrElse Not Transactions.TryGetValue(strUnqID, tx) Then Return False
            Transactions.Remove(strUnqID)
        End SyncLock
        If blnCommit Then tx.Commit() Else tx.Rollback()
        tx.Dispose()
        Return True
    End Function
End Class
End Namespace
