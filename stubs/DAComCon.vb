' Stands in for the maker's framework (TTDataAccess), which can't be had: connections and
' transactions kept under the request key for the whole process, on SQLite.
Namespace TTDataAccess.FRW.TTDataAccess
    Public Class DAComCon
        Public Enum UdtTransactionLevel
            TranSnapShot
            dalReadCommitted
            ReadCommitted
            ReadUncommitted
        End Enum

        Private Shared ReadOnly colCon As New Dictionary(Of String, SqliteConnection)
        Private Shared ReadOnly colTxn As New Dictionary(Of String, SqliteTransaction)

        ''' <summary>Opens a connection under the key; False when one was open already, which stays.</summary>
        Public Function FuncCreateConnection(ByVal strKey As String, ByVal strCnStr As String) As Boolean
            SyncLock colCon
                If colCon.ContainsKey(strKey) Then Return False
                Dim cn As New SqliteConnection(strCnStr)
                cn.Open()
                colCon(strKey) = cn
            End SyncLock
            Return True
        End Function

        Public Function FuncBeginTransaction(ByVal strKey As String, ByVal Level As UdtTransactionLevel) As Boolean
            ' SQLite knows serializable and read-uncommitted isolation only.
            Dim iso As IsolationLevel = If(Level = UdtTransactionLevel.ReadUncommitted, IsolationLevel.ReadUncommitted, IsolationLevel.Serializable)
            SyncLock colCon
                colTxn(strKey) = colCon(strKey).BeginTransaction(iso)
            End SyncLock
            Return True
        End Function

        Public Function FuncCommitTransaction(ByVal strKey As String) As Boolean
            Return EndTransaction(strKey, True)
        End Function

        Public Function FuncRollbackTransaction(ByVal strKey As String) As Boolean
            Return EndTransaction(strKey, False)
        End Function

        Private Function EndTransaction(ByVal strKey As String, ByVal blnCommit As Boolean) As Boolean
            Dim txn As SqliteTransaction = Nothing
            SyncLock colCon
                If Not colTxn.TryGetValue(strKey, txn) Then Return False
                colTxn.Remove(strKey)
            End SyncLock
            If blnCommit Then txn.Commit() Else txn.Rollback()
            txn.Dispose()
            Return True
        End Function

        Public Function FuncCloseConnection(ByVal strKey As String) As Boolean
            Dim cn As SqliteConnection = Nothing
            EndTransaction(strKey, False)
            SyncLock colCon
                If Not colCon.TryGetValue(strKey, cn) Then Return False
                colCon.Remove(strKey)
            End SyncLock
            cn.Dispose()
            Return True
        End Function

        ''' <summary>
        ''' A command on the key's connection, inside its transaction if one is open. ParamValues
        ''' holds pairs of a parameter name and its value.
        ''' </summary>
        Public Function FuncCommand(ByVal strKey As String, ByVal strSql As String, ByVal ParamArray ParamValues() As Object) As SqliteCommand
            Dim txn As SqliteTransaction = Nothing
            Dim cmd As SqliteCommand
            SyncLock colCon
                cmd = colCon(strKey).CreateCommand()
                colTxn.TryGetValue(strKey, txn)
            End SyncLock
            cmd.CommandText = strSql
            cmd.Transaction = txn
            For i As Integer = 0 To ParamValues.Length - 2 Step 2
                cmd.Parameters.AddWithValue(CStr(ParamValues(i)), If(ParamValues(i + 1), DBNull.Value))
            Next
            Return cmd
        End Function

        ''' <summary>The rows of a query on the key's connection as a table named strTable, every value as text ("" for NULL).</summary>
        Public Function FuncGetTable(ByVal strKey As String, ByVal strTable As String, ByVal strSql As String, ByVal ParamArray ParamValues() As Object) As DataTable
            Dim dt As New DataTable(strTable)
            Using cmd As SqliteCommand = FuncCommand(strKey, strSql, ParamValues)
                Using rdr As SqliteDataReader = cmd.ExecuteReader()
                    For i As Integer = 0 To rdr.FieldCount - 1
                        dt.Columns.Add(rdr.GetName(i), GetType(String))
                    Next
                    While rdr.Read()
                        Dim row As DataRow = dt.NewRow()
                        For i As Integer = 0 To rdr.FieldCount - 1
                            row(i) = If(rdr.IsDBNull(i), "", Convert.ToString(rdr.GetValue(i), Globalization.CultureInfo.InvariantCulture))
                        Next
                        dt.Rows.Add(row)
                    End While
                End Using
            End Using
            Return dt
        End Function
    End Class
End Namespace
