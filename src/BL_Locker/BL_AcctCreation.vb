Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONO.WELNONOGEN

''' <summary>Checks the keys of a locker account screen.</summary>
Public Class BL_AcctCreation
    ''' <summary>
    ''' Must be set before any check runs, because Check reads the request with this schema.
    ''' ScrXmlCaption supplies the field captions for V002.
    ''' </summary>
    Public Property ScrXmlSchema As String
    Public Property ScrXmlCaption As String

    ''' <summary>"0" and the screen's reply XML with V002 when the branch or the product is unknown, else "-1".</summary>
    Public Function FnKeyvaldtn(ByVal strKey As String, ByVal strXML As String) As String()
        Return Check(strKey, strXML, False)
    End Function

    ''' <summary>"-1" when the account exists, else "0" and the screen's reply XML with P019.</summary>
    Public Function FnChkExists(ByVal strKey As String, ByVal strXML As String) As String()
        Return Check(strKey, strXML, True)
    End Function

    ''' <summary>
    ''' blnAccount chooses the check: the account's existence, or whether its branch and product
    ''' exist. It gives {"-1", ""} when the check passes. Otherwise it gives "0" and the request
    ''' rebuilt with the messages.
    ''' </summary>
    Private Function Check(ByVal strKey As String, ByVal strXML As String, ByVal blnAccount As Boolean) As String()
        Dim objMsg As New clsXMLMessage
        Dim objTxn As New DAComCon
        Dim colnEnt() As Collection = Nothing
        Dim ds As New DataSet
        Dim strErr As String = ""
        objMsg.FuncGetXMLString(strXML, colnEnt, ds, strErr, ScrXmlSchema)
        ' Only the first LCK_tInstEnt row is read, so a request without that row throws here.
        Dim row As DataRow = ds.Tables("LCK_tInstEnt").Rows(0)
        Dim strLang As String = New clsWELNONOGEN().FnRtnEntColValue(colnEnt, "evUsrBrwLang")
        If blnAccount Then
            If objTxn.FuncGetTable(strKey, "T", "SELECT 1 FROM LCK_tInstEnt WHERE BrID = @BrID AND PrdID = @PrdID AND AcctID = @AcctID", "@BrID", row("BrID"), "@PrdID", row("PrdID"), "@AcctID", row("AcctID")).Rows.Count > 0 Then Return {"-1", ""}
            strErr = objMsg.FuncAppendMessage(strErr, "P019", "PROCESS", New StrManip().FNReadResource("P019", strLang, "MSG"), "")
        Else
            ' Both lookups always run and each appends its own V002. Success is therefore found by
            ' comparing strErr with this copy: with an unknown branch and product, two messages
            ' are added and "0" is returned.
            Dim strBefore As String = strErr
            If objTxn.FuncGetTable(strKey, "T", "SELECT 1 FROM SYS_tBranch WHERE BrID = @BrID", "@BrID", row("BrID")).Rows.Count = 0 Then strErr = Invalid(strErr, ScrXmlCaption, "LCK_tInstEnt", "BrID", strLang)
            If objTxn.FuncGetTable(strKey, "T", "SELECT 1 FROM LON_tPrdMst WHERE PrdID = @PrdID", "@PrdID", row("PrdID")).Rows.Count = 0 Then strErr = Invalid(strErr, ScrXmlCaption, "LCK_tInstEnt", "PrdID", strLang)
            If strErr = strBefore Then Return {"-1", ""}
        End If
        ' The reply is built from the request's own entries and DataSet, so the screen gets its
        ' values back with the messages.
        Return {"0", objMsg.FuncSetXMLString(colnEnt, ds, strErr)}
    End Function
End Class
