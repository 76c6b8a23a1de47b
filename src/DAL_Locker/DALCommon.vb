Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper

''' <summary>What the locker DALs share: a table's row in a screen XML, its values, SQL on the key's connection, rows as XML.</summary>
Friend Module DALCommon
    ''' <summary>Row 0 of strTable in a DataSet's XML, every column it holds read as it stands.</summary>
    Friend Function XMLRow(ByVal strXML As String, ByVal strTable As String) As DataRow
        Return New StrManip().FnXMLToDS(strXML, "").Tables(strTable).Rows(0)
    End Function

    ''' <summary>The row's value of strColumn, "" when the row has no such column.</summary>
    Friend Function FieldValue(ByVal row As DataRow, ByVal strColumn As String) As String
        Return If(row.Table.Columns.Contains(strColumn), CStr(row(strColumn)), "")
    End Function

    ''' <summary>"-1" when the statement changed a row, else "0".</summary>
    Friend Function Execute(ByVal strKey As String, ByVal strSql As String, ByVal ParamArray ParamValues() As Object) As String()
        Using cmd = New DAComCon().FuncCommand(strKey, strSql, ParamValues)
            Return {If(cmd.ExecuteNonQuery() > 0, "-1", "0"), ""}
        End Using
    End Function

    Friend Function SelectRows(ByVal strKey As String, ByVal strTable As String, ByVal strSql As String, ByVal ParamArray ParamValues() As Object) As DataTable
        Return New DAComCon().FuncGetTable(strKey, strTable, strSql, ParamValues)
    End Function

    Friend Function TableXML(ByVal dt As DataTable) As String
        Dim ds As New DataSet("ROWS")
        ds.Tables.Add(dt)
        Return New StrManip().FnDSToXML(ds)
    End Function
End Module
