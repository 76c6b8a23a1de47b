Imports WELNONOFRW.FRW.TTUnAuthorized

''' <summary>Renewal or closure of a locker account: the account's own AccStatus, OpeningDt and ExpiryDt in LCK_tInstEnt.</summary>
Public Class DAL_LCKRenwCls
    Private Const Table As String = "LCK_tInstEnt"
    Private Const Fields As String = "BrID, PrdID, AcctID, CusID, AcctName, AccStatus, OpeningDt, ExpiryDt"
    Private Const Keys As String = "BrID, PrdID, AcctID"
    Private Const KeyFilter As String = " WHERE BrID = @BrID AND PrdID = @PrdID AND AcctID = @AcctID"

    Public Function FnGetPrdID(ByVal strKey As String, ByVal strMnuID As String) As String()
        Return MenuProduct(strKey, strMnuID)
    End Function

    ''' <summary>"-1" and the account, "1" when it is not found.</summary>
    Public Function FnGetData(ByVal strKey As String, ByVal strBrID As String, ByVal strAcctID As String, ByVal strPrdID As String, ByVal strOprtn As String) As String()
        Return Find(strKey, Fields & " FROM LCK_tInstEnt", strBrID, strPrdID, strAcctID)
    End Function

    ''' <summary>"-1" and the account's SendToEdit, LstModBy and LstModDt when it is found.</summary>
    Public Function FnFetchRecStatus(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
        Return Find(strKey, "SendToEdit, LstModBy, LstModDt FROM LCK_tInstEnt", strBrID, strPrdID, strAcctID)
    End Function

    ''' <summary>"-1" and the history row with that HDU_PK_ID, as LCK_tInstEnt.</summary>
    Public Function FnGetHist(ByVal strKey As String, ByVal strPKID As String) As String()
        Dim dt As DataTable = SelectRows(strKey, Table, "SELECT " & Fields & " FROM LCK_tInstEnt_H WHERE HDU_PK_ID = @PKID", "@PKID", strPKID)
        Return {If(dt.Rows.Count > 0, "-1", "1"), TableXML(dt)}
    End Function

    ''' <summary>"-1" and the names of the account's branch (BrName) and product (Prddesc).</summary>
    Public Function FnGetDesc(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
        Dim dt As DataTable = SelectRows(strKey, "DESC", "SELECT b.BrName, p.Prddesc FROM SYS_tBranch b, LON_tPrdMst p WHERE b.BrID = @BrID AND p.PrdID = @PrdID", "@BrID", strBrID, "@PrdID", strPrdID)
        Return {If(dt.Rows.Count > 0, "-1", "1"), TableXML(dt)}
    End Function

    ''' <summary>
    ''' Flag "R" marks the account rejected. MC on a menu with a checker sets only the pending flag,
    ''' as the change waits in the queue; otherwise AccStatus, OpeningDt and ExpiryDt are written
    ''' approved (A stamps the approver), with a history row when intHist is 1.
    ''' </summary>
    Public Function FnUPDLckRenwCls(ByVal strMnuID As String, ByVal strKey As String, ByVal strXML As String, ByVal strDtTime As String, ByVal strUsrID As String, ByVal strFlag As String, ByVal intHist As Integer, ByVal strOprtn As String, ByVal strLang As String) As String()
        Dim row As DataRow = XMLRow(strXML, Table)
        If strFlag = "R" Then Return UpdateRow(strKey, Table, "", Keys, row, "Reject", "Y", "SendToEdit", "N")
        If strOprtn = "MC" AndAlso New TTUnAuthorized().FnChkApprv(strKey, strMnuID)(0) = "1" Then
            Return UpdateRow(strKey, Table, "", Keys, row, "SendToEdit", "Y", "LstModBy", strUsrID, "LstModDt", strDtTime)
        End If
        Dim strStamp As String = If(strOprtn = "A", "LstApprvd", "LstMod")
        Dim strRet() As String = UpdateRow(strKey, Table, "AccStatus, OpeningDt, ExpiryDt", Keys, row, "Approve", "Y", "SendToEdit", "N", "Reject", "N", strStamp & "By", strUsrID, strStamp & "Dt", strDtTime)
        If strRet(0) = "-1" AndAlso intHist = 1 Then strRet = WriteHist(strKey, Table, DAL_AcctCreation.Fields, Keys, row)
        Return strRet
    End Function

    ''' <summary>Withdraws a renewal or closure that waits for approval: "-1", else "0" and V099.</summary>
    Public Function FnDelRenwCls(ByVal strKey As String, ByVal strMnuID As String, ByVal strXML As String, ByVal strOprtn As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strLang As String) As String()
        Return FailMessage(Execute(strKey, "UPDATE LCK_tInstEnt SET SendToEdit = 'N'" & KeyFilter & " AND SendToEdit = 'Y'", "@BrID", strBrID, "@PrdID", strPrdID, "@AcctID", strAcctID), "V099", strLang)
    End Function

    Private Function Find(ByVal strKey As String, ByVal strColsFrom As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
        Dim dt As DataTable = SelectRows(strKey, Table, "SELECT " & strColsFrom & KeyFilter, "@BrID", strBrID, "@PrdID", strPrdID, "@AcctID", strAcctID)
        Return {If(dt.Rows.Count > 0, "-1", "1"), TableXML(dt)}
    End Function
End Class
