''' <summary>The locker operations (visits) LCK_tOperations and their history LCK_tOperations_H.</summary>
Public Class DAL_LckOperations
    Private Const Table As String = "LCK_tOperations"
    Private Const Fields As String = "BrID, PrdID, AcctID, DAcctID, LckOprId, OprDate, VisitorName, InTime, OutTime, Remarks"
    Private Const Keys As String = "BrID, PrdID, AcctID, LckOprId"
    Private Const KeyFilter As String = " WHERE BrID = @BrID AND PrdID = @PrdID AND AcctID = @AcctID AND LckOprId = @LckOprId"

    Public Property ScrXmlSchema As String

    Public Function FnGetPrdID(ByVal strKey As String, ByVal strMnuID As String) As String()
        Return MenuProduct(strKey, strMnuID)
    End Function

    ''' <summary>"-1" and the operation's SendToEdit, LstModBy and LstModDt when it is found.</summary>
    Public Function FnFetchRecStatus(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strLckOprId As String) As String()
        Return Find(strKey, "SendToEdit, LstModBy, LstModDt", strBrID, strPrdID, strAcctID, strLckOprId)
    End Function

    ''' <summary>"-1" and the operation, "1" when it is not found.</summary>
    Public Function Fngetdata(ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strKey As String, ByVal strLckOprId As String) As String()
        Return Find(strKey, Fields, strBrID, strPrdID, strAcctID, strLckOprId)
    End Function

    ''' <summary>"-1" and the operation; else "1" and P019.</summary>
    Public Function FnViewOperations(ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strLckOprId As String, ByVal strKey As String, ByVal strLang As String) As String()
        Return FailMessage(Find(strKey, Fields, strBrID, strPrdID, strAcctID, strLckOprId), "P019", strLang)
    End Function

    ''' <summary>"-1" and the history row with that HDU_PK_ID; else "1" and P019.</summary>
    Public Function FnGetHist(ByVal strKey As String, ByVal strPKID As String, ByVal strLang As String) As String()
        Dim dt As DataTable = SelectRows(strKey, Table, "SELECT " & Fields & " FROM LCK_tOperations_H WHERE HDU_PK_ID = @PKID", "@PKID", strPKID)
        Return FailMessage({If(dt.Rows.Count > 0, "-1", "1"), TableXML(dt)}, "P019", strLang)
    End Function

    ''' <summary>Inserts the operation with the flags given, and a history row when intHist is 1.</summary>
    Public Function FnInsLockerOprtns(ByVal strKey As String, ByVal strXML As String, ByVal strDtTime As String, ByVal strUsrID As String, ByVal strApprove As String, ByVal strSendToEdit As String, ByVal intHist As Integer, ByVal strMnuID As String, ByVal strOprtn As String, ByVal strLang As String, ByVal AllowOverride As String, ByVal strChkApprv As String) As String()
        Dim row As DataRow = XMLRow(strXML, Table)
        Dim strRet() As String = InsertRow(strKey, Table, Fields, row, "Approve", strApprove, "SendToEdit", strSendToEdit, "Reject", "N", "CrtdBy", strUsrID, "CrtdDt", strDtTime)
        If strRet(0) = "-1" AndAlso intHist = 1 Then strRet = WriteHist(strKey, Table, Fields, Keys, row)
        Return strRet
    End Function

    ''' <summary>
    ''' Edit flag "R" marks the operation rejected. MC that the approval check ("0" none needed)
    ''' sends to a checker sets only the pending flag, as the change waits in the queue; otherwise
    ''' the values the XML holds are written, approved (A stamps the approver), with a history row
    ''' when intHist is 1.
    ''' </summary>
    Public Function FnUPDopertions(ByVal strKey As String, ByVal strXML As String, ByVal strDtTime As String, ByVal strUsrID As String, ByVal AllowOverride As String, ByVal strEdit As String, ByVal intHist As Integer, ByVal strMnuID As String, ByVal strOprtn As String, ByVal strLang As String, ByVal strChkApprv As String) As String()
        Dim row As DataRow = XMLRow(strXML, Table)
        If strEdit = "R" Then Return UpdateRow(strKey, Table, "", Keys, row, "Reject", "Y", "SendToEdit", "N")
        If strOprtn = "MC" AndAlso strChkApprv <> "0" Then Return UpdateRow(strKey, Table, "", Keys, row, "SendToEdit", strEdit, "LstModBy", strUsrID, "LstModDt", strDtTime)
        Dim strStamp As String = If(strOprtn = "A", "LstApprvd", "LstMod")
        Dim strRet() As String = UpdateRow(strKey, Table, Fields, Keys, row, "Approve", "Y", "SendToEdit", strEdit, "Reject", "N", strStamp & "By", strUsrID, strStamp & "Dt", strDtTime)
        If strRet(0) = "-1" AndAlso intHist = 1 Then strRet = WriteHist(strKey, Table, Fields, Keys, row)
        Return strRet
    End Function

    Public Function FnDelLockerOperations(ByVal strKey As String, ByVal strMnuID As String, ByVal strXML As String, ByVal strOprtn As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strLckOprId As String, ByVal strLang As String) As String()
        Return FailMessage(Execute(strKey, "DELETE FROM LCK_tOperations" & KeyFilter, "@BrID", strBrID, "@PrdID", strPrdID, "@AcctID", strAcctID, "@LckOprId", strLckOprId), "V099", strLang)
    End Function

    Private Function Find(ByVal strKey As String, ByVal strCols As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strLckOprId As String) As String()
        Dim dt As DataTable = SelectRows(strKey, Table, "SELECT " & strCols & " FROM LCK_tOperations" & KeyFilter, "@BrID", strBrID, "@PrdID", strPrdID, "@AcctID", strAcctID, "@LckOprId", strLckOprId)
        Return {If(dt.Rows.Count > 0, "-1", "1"), TableXML(dt)}
    End Function
End Class
