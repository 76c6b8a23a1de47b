Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage

''' <summary>What the locker DALs share: a table's row in a screen XML, SQL on the key's connection, rows as XML, and the writes of a master with its history.</summary>
Friend Module DALCommon
    ''' <summary>The flag and stamp columns of every locker master and its history table.</summary>
    Friend Const StampCols As String = "Approve, SendToEdit, Reject, CrtdBy, CrtdDt, LstModBy, LstModDt, LstApprvdBy, LstApprvdDt"

    ''' <summary>Row 0 of strTable in a DataSet's XML, every column it holds read as it stands.</summary>
    Friend Function XMLRow(ByVal strXML As String, ByVal strTable As String) As DataRow
        Return New StrManip().FnXMLToDS(strXML, "").Tables(strTable).Rows(0)
    End Function

    ''' <summary>The DETAIL of a screen's request or reply XML, every column it holds read as it stands.</summary>
    Friend Function DetailDS(ByVal strXML As String) As DataSet
        Dim colnEnt() As Collection = Nothing
        Dim ds As New DataSet
        Call New clsXMLMessage().FuncGetXMLString(strXML, colnEnt, ds, "", "")
        Return ds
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

    ''' <summary>A lookup's or a write's answer as it is when it succeeded ("-1"), else its code and the message strCode.</summary>
    Friend Function FailMessage(ByVal strRet() As String, ByVal strCode As String, ByVal strLang As String) As String()
        If strRet(0) = "-1" Then Return strRet
        Return {strRet(0), New clsXMLMessage().FuncAppendMessage("", strCode, "PROCESS", New StrManip().FNReadResource(strCode, strLang, "MSG"), "")}
    End Function

    ''' <summary>"-1" and the product of the menu, in a PrdID column.</summary>
    Friend Function MenuProduct(ByVal strKey As String, ByVal strMnuID As String) As String()
        Dim dt As DataTable = SelectRows(strKey, "SYS_tMenu", "SELECT PrdID FROM SYS_tMenu WHERE MnuID = @MnuID", "@MnuID", strMnuID)
        Return {If(dt.Rows.Count > 0, "-1", "0"), TableXML(dt)}
    End Function

    ''' <summary>Inserts the row's values of strFields into strTable, with the flag columns given as pairs of a column and its value.</summary>
    Friend Function InsertRow(ByVal strKey As String, ByVal strTable As String, ByVal strFields As String, ByVal row As DataRow, ByVal ParamArray Flags() As Object) As String()
        Dim lstCols As List(Of String) = Split(strFields, ", ").Where(Function(f) f <> "").ToList()
        Dim lstParam As List(Of Object) = FieldParams(row, lstCols)
        For i As Integer = 0 To Flags.Length - 2 Step 2
            lstCols.Add(Flags(i))
            lstParam.AddRange({"@" & Flags(i), Flags(i + 1)})
        Next
        Return Execute(strKey, "INSERT INTO " & strTable & " (" & String.Join(", ", lstCols) & ") VALUES (@" & String.Join(", @", lstCols) & ")", lstParam.ToArray())
    End Function

    ''' <summary>
    ''' Updates the row of strTable that strKeys name with those of strFields the row holds, other
    ''' than the keys, and with the flag columns given as pairs of a column and its value.
    ''' </summary>
    Friend Function UpdateRow(ByVal strKey As String, ByVal strTable As String, ByVal strFields As String, ByVal strKeys As String, ByVal row As DataRow, ByVal ParamArray Flags() As Object) As String()
        Dim arrKeys() As String = Split(strKeys, ", ")
        Dim lstSet As List(Of String) = Split(strFields, ", ").Where(Function(f) f <> "" AndAlso row.Table.Columns.Contains(f) AndAlso Not arrKeys.Contains(f)).Select(Function(f) f & " = @" & f).ToList()
        Dim lstParam As List(Of Object) = FieldParams(row, Split(strFields & ", " & strKeys, ", ").Where(Function(f) f <> "").Distinct())
        For i As Integer = 0 To Flags.Length - 2 Step 2
            lstSet.Add(Flags(i) & " = @" & Flags(i))
            lstParam.AddRange({"@" & Flags(i), Flags(i + 1)})
        Next
        Return Execute(strKey, "UPDATE " & strTable & " SET " & String.Join(", ", lstSet) & " WHERE " & KeyFilter(strKeys), lstParam.ToArray())
    End Function

    ''' <summary>A history row (strTable & "_H") from the master row that strKeys name.</summary>
    Friend Function WriteHist(ByVal strKey As String, ByVal strTable As String, ByVal strFields As String, ByVal strKeys As String, ByVal row As DataRow) As String()
        Dim strCols As String = strFields & ", " & StampCols
        Return Execute(strKey, "INSERT INTO " & strTable & "_H (" & strCols & ") SELECT " & strCols & " FROM " & strTable & " WHERE " & KeyFilter(strKeys), FieldParams(row, Split(strKeys, ", ")).ToArray())
    End Function

    Private Function KeyFilter(ByVal strKeys As String) As String
        Return String.Join(" AND ", Split(strKeys, ", ").Select(Function(k) k & " = @" & k))
    End Function

    Private Function FieldParams(ByVal row As DataRow, ByVal Fields As IEnumerable(Of String)) As List(Of Object)
        Dim lstParam As New List(Of Object)
        For Each strField As String In Fields
            lstParam.AddRange({"@" & strField, FieldValue(row, strField)})
        Next
        Return lstParam
    End Function
End Module
