''' <summary>
''' Locker accounts LCK_tInstEnt with their history LCK_tInstEnt_H and their charges
''' LON_tAcctCharges (one row a charge, shown as one row with the ids joined by "|"), and the
''' product and customer rows the account opening screen reads.
''' </summary>
Public Class DAL_AcctCreation
    Private Const Table As String = "LCK_tInstEnt"
    Friend Const Fields As String = "BrID, PrdID, AcctID, CusID, AcctName, CyID, OpeningDt, TennureMonths, ExpiryDt, AccStatus, AcctLevelAdd"
    Private Const Keys As String = "BrID, PrdID, AcctID"
    Private Const KeyFilter As String = " WHERE BrID = @BrID AND PrdID = @PrdID AND AcctID = @AcctID"

    Public Property ScrXmlSchema As String

    Public Function FnGetPrdID(ByVal strKey As String, ByVal strMnuID As String) As String()
        Return MenuProduct(strKey, strMnuID)
    End Function

    ''' <summary>"-1" and the purpose of the product's account number sequence (AutoGenPurp).</summary>
    Public Function FunGetAutoGenPurp(ByVal strKey As String, ByVal strPrdID As String) As String()
        Return Product(strKey, "AutoGenPurp", strPrdID)
    End Function

    ''' <summary>"-1" and the product's tenure in months (LnPeriodMns).</summary>
    Public Function FnTenure(ByVal strKey As String, ByVal strPrdID As String) As String()
        Return Product(strKey, "LnPeriodMns", strPrdID)
    End Function

    ''' <summary>"-1" and the product's charge ids, a row each.</summary>
    Public Function FnFetchChrgeID(ByVal strKey As String, ByVal strPrdID As String) As String()
        Dim dt As DataTable = SelectRows(strKey, "LON_tPrdCharges", "SELECT ChargeId FROM LON_tPrdCharges WHERE PrdID = @PrdID ORDER BY ChargeId", "@PrdID", strPrdID)
        Return {If(dt.Rows.Count > 0, "-1", "0"), TableXML(dt)}
    End Function

    ''' <summary>"-1" and the account's SendToEdit, LstModBy and LstModDt when it is found.</summary>
    Public Function FnFetchRecStatus(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
        Dim dt As DataTable = Account(strKey, "SendToEdit, LstModBy, LstModDt", strBrID, strPrdID, strAcctID)
        Return {If(dt.Rows.Count > 0, "-1", "1"), TableXML(dt)}
    End Function

    ''' <summary>The account with its customer (CUS_tCusMst) and charges (LON_tAcctCharges) as XML; no table when it is not found.</summary>
    Public Function Fn_LCK_sSelAcctDetl(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String
        Dim dt As DataTable = Account(strKey, Fields, strBrID, strPrdID, strAcctID)
        Return If(dt.Rows.Count = 0, "", New WELNONOFRW.FRW.TTDeveloper.StrManip().FnDSToXML(AccountDS(strKey, dt)))
    End Function

    ''' <summary>The history row with that HDU_PK_ID with its customer and the account's charges; no table when there is none.</summary>
    Public Function FN_LCK_sSelAcctInst_H(ByVal strKey As String, ByVal strPKID As String) As DataSet
        Dim dt As DataTable = SelectRows(strKey, Table, "SELECT " & Fields & " FROM LCK_tInstEnt_H WHERE HDU_PK_ID = @PKID", "@PKID", strPKID)
        Return If(dt.Rows.Count = 0, New DataSet, AccountDS(strKey, dt))
    End Function

    ''' <summary>
    ''' NC and GC insert the account and its charges with the flags and stamps the XML holds, and a
    ''' history row when strHist is "Y"; MC marks the existing account pending, its change waiting
    ''' in the queue.
    ''' </summary>
    Public Function Func_LCK_sINSCtrlAcctMst(ByVal strKey As String, ByVal strXML As String, ByVal strHist As String, ByVal AllowOverride As String, ByVal strOprtn As String) As String()
        Dim ds As DataSet = DetailDS(strXML)
        Dim row As DataRow = ds.Tables(Table).Rows(0)
        If strOprtn = "MC" Then
            Dim lstFlags As New List(Of Object) From {"SendToEdit", "Y"}
            If row.Table.Columns.Contains("LSTMODBY") Then lstFlags.AddRange({"LstModBy", row("LSTMODBY"), "LstModDt", FieldValue(row, "LSTMODDT")})
            Return UpdateRow(strKey, Table, "", Keys, row, lstFlags.ToArray())
        End If
        Dim strRet() As String = InsertRow(strKey, Table, Fields, row, Stamps(row))
        If strRet(0) = "-1" Then strRet = WriteCharges(strKey, ds, row, Nothing)
        If strRet(0) = "-1" AndAlso strHist = "Y" Then strRet = WriteHist(strKey, Table, Fields, Keys, row)
        Return strRet
    End Function

    ''' <summary>
    ''' R marks the account rejected; otherwise (A, and MC without a checker) the account and its
    ''' charges are written approved with the stamps the XML holds, A with a history row.
    ''' </summary>
    Public Function FN_LCK_sUPDCtrlAcctMst(ByVal strKey As String, ByVal strXML As String, ByVal AllowOverride As String, ByVal strEdit As String, ByVal strApprove As String, ByVal strOprtn As String, ByVal strCaption As String) As String()
        Dim ds As DataSet = DetailDS(strXML)
        Dim row As DataRow = ds.Tables(Table).Rows(0)
        If strOprtn = "R" Then Return UpdateRow(strKey, Table, "", Keys, row, "Reject", "Y", "SendToEdit", "N")
        Dim lstFlags As New List(Of Object) From {"Approve", "Y", "SendToEdit", "N", "Reject", "N"}
        For Each strStamp As String In {"LstModBy", "LstModDt", "LstApprvdBy", "LstApprvdDt"}
            If row.Table.Columns.Contains(strStamp.ToUpper()) Then lstFlags.AddRange({strStamp, row(strStamp.ToUpper())})
        Next
        Dim strRet() As String = UpdateRow(strKey, Table, Fields, Keys, row, lstFlags.ToArray())
        If strRet(0) = "-1" Then strRet = WriteCharges(strKey, ds, row, lstFlags)
        If strRet(0) = "-1" AndAlso strOprtn = "A" Then strRet = WriteHist(strKey, Table, Fields, Keys, row)
        Return FailMessage(strRet, "P019", "en-US")
    End Function

    ''' <summary>"-1" when an approved account exists.</summary>
    Public Function Fn_LCK_sAcctEnt_AppChk(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String
        Return If(Account(strKey, "Approve", strBrID, strPrdID, strAcctID).Select("Approve = 'Y'").Length > 0, "-1", "0")
    End Function

    ''' <summary>Deletes the account and its charges: "-1", else "1" and P019.</summary>
    Public Function Fn_LCK_sAcctInst_DEL(ByVal strKey As String, ByVal strMnuID As String, ByVal strXML As String, ByVal strOprtn As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strLang As String) As String()
        Execute(strKey, "DELETE FROM LON_tAcctCharges" & KeyFilter, "@BrID", strBrID, "@PrdID", strPrdID, "@AcctID", strAcctID)
        Dim strRet() As String = Execute(strKey, "DELETE FROM LCK_tInstEnt" & KeyFilter, "@BrID", strBrID, "@PrdID", strPrdID, "@AcctID", strAcctID)
        Return FailMessage({If(strRet(0) = "-1", "-1", "1"), ""}, "P019", strLang)
    End Function

    ''' <summary>"-1" and the customer's CusID, name (as AcctName) and DOB; "0" when the customer is unknown.</summary>
    Public Function FnFetchCusDetl(ByVal strXML As String, ByVal strKey As String, ByVal strBrID As String, ByVal strCusID As String) As String()
        Dim dt As DataTable = SelectRows(strKey, "CUS_tCusMst", "SELECT CusID, CusName AS AcctName, DOB FROM CUS_tCusMst WHERE CusID = @CusID", "@CusID", strCusID)
        Return {If(dt.Rows.Count > 0, "-1", "0"), TableXML(dt)}
    End Function

    Private Function Product(ByVal strKey As String, ByVal strColumn As String, ByVal strPrdID As String) As String()
        Dim dt As DataTable = SelectRows(strKey, "LON_tPrdMst", "SELECT " & strColumn & " FROM LON_tPrdMst WHERE PrdID = @PrdID", "@PrdID", strPrdID)
        Return {If(dt.Rows.Count > 0, "-1", "0"), TableXML(dt)}
    End Function

    Private Function Account(ByVal strKey As String, ByVal strCols As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As DataTable
        Return SelectRows(strKey, Table, "SELECT " & strCols & " FROM LCK_tInstEnt" & KeyFilter, "@BrID", strBrID, "@PrdID", strPrdID, "@AcctID", strAcctID)
    End Function

    ''' <summary>The account's row with its customer's DOB and its charges joined by "|".</summary>
    Private Function AccountDS(ByVal strKey As String, ByVal dtAcct As DataTable) As DataSet
        Dim row As DataRow = dtAcct.Rows(0)
        Dim ds As New DataSet("ROWS")
        ds.Tables.Add(dtAcct)
        ds.Tables.Add(SelectRows(strKey, "CUS_tCusMst", "SELECT DOB FROM CUS_tCusMst WHERE CusID = @CusID", "@CusID", row("CusID")))
        ds.Tables.Add(SelectRows(strKey, "LON_tAcctCharges", "SELECT IFNULL(GROUP_CONCAT(ChargeId, '|'), '') AS ChargeId FROM (SELECT ChargeId FROM LON_tAcctCharges" & KeyFilter & " ORDER BY ChargeId)",
                                 "@BrID", row("BrID"), "@PrdID", row("PrdID"), "@AcctID", row("AcctID")))
        Return ds
    End Function

    ''' <summary>The account's flag and stamp columns that the row holds, as pairs of a column and its value.</summary>
    Private Function Stamps(ByVal row As DataRow) As Object()
        Return Split(StampCols, ", ").Where(Function(c) row.Table.Columns.Contains(c)).SelectMany(Function(c) New Object() {c, row(c)}).ToArray()
    End Function

    ''' <summary>
    ''' Replaces the account's charges with the ids that LON_tAcctCharges joins by "|", each with
    ''' Flags, or when Flags is Nothing with the stamps that charge row holds.
    ''' </summary>
    Private Function WriteCharges(ByVal strKey As String, ByVal ds As DataSet, ByVal row As DataRow, ByVal Flags As List(Of Object)) As String()
        Execute(strKey, "DELETE FROM LON_tAcctCharges" & KeyFilter, "@BrID", row("BrID"), "@PrdID", row("PrdID"), "@AcctID", row("AcctID"))
        If Not ds.Tables.Contains("LON_tAcctCharges") OrElse ds.Tables("LON_tAcctCharges").Rows.Count = 0 Then Return {"-1", ""}
        Dim rowChg As DataRow = ds.Tables("LON_tAcctCharges").Rows(0)
        Dim arrFlags() As Object = If(Flags Is Nothing, Stamps(rowChg), Flags.Concat({"CrtdBy", FieldValue(rowChg, "CrtdBy"), "CrtdDt", FieldValue(rowChg, "CrtdDt")}).ToArray())
        For Each strCharge As String In Split(rowChg("ChargeId"), "|").Where(Function(c) c <> "")
            Dim strRet() As String = InsertRow(strKey, "LON_tAcctCharges", Keys, row, arrFlags.Concat({"ChargeId", strCharge}).ToArray())
            If strRet(0) <> "-1" Then Return strRet
        Next
        Return {"-1", ""}
    End Function
End Class
