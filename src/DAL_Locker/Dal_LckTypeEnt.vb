Imports WELNONOFRW.FRW.TTUnAuthorized

''' <summary>The locker type master LCK_tTypeEnt and its history LCK_tTypeEnt_H.</summary>
Public Class Dal_LckTypeEnt
    Private Const Table As String = "LCK_tTypeEnt"
    Private Const Fields As String = "LckTypeID, LckTypeDesc, BrID, SecAmtChk, SecPercentLBound, SecPercentUBound"
    ''' <summary>The stamp columns a screen XML may carry, and the master's columns they fill.</summary>
    Private Shared ReadOnly Stamps As New Dictionary(Of String, String) From {{"LSTMODBY", "LstModBy"}, {"LSTMODDT", "LstModDt"}, {"LSTAPPRVDBY", "LstApprvdBy"}, {"LSTAPPRVDDT", "LstApprvdDt"}}

    Public Property ScrXmlSchema As String

    ''' <summary>"1" and the record's SendToEdit, LstModBy and LstModDt when it is found, else "0".</summary>
    Public Function FnFetchRecStat(ByVal strKey As String, ByVal strLckTypeID As String, ByVal strBrID As String) As String()
        Dim dt As DataTable = SelectRows(strKey, Table, "SELECT SendToEdit, LstModBy, LstModDt FROM LCK_tTypeEnt WHERE LckTypeID = @ID", "@ID", strLckTypeID)
        Return {If(dt.Rows.Count > 0, "1", "0"), TableXML(dt)}
    End Function

    ''' <summary>"-1" and the record, "1" when it is not found.</summary>
    Public Function Fngetdata(ByVal strScrID As String, ByVal strKey As String, ByVal strLckTypeID As String, ByVal strBrID As String) As String()
        Dim dt As DataTable = SelectRows(strKey, Table, "SELECT " & Fields & " FROM LCK_tTypeEnt WHERE LckTypeID = @ID", "@ID", strLckTypeID)
        Return {If(dt.Rows.Count > 0, "-1", "1"), TableXML(dt)}
    End Function

    ''' <summary>"-1" and the history row with that HDU_PK_ID, "1" when there is none.</summary>
    Public Function FnGetHist(ByVal strKey As String, ByVal strPKID As String) As String()
        Dim dt As DataTable = SelectRows(strKey, Table, "SELECT " & Fields & " FROM LCK_tTypeEnt_H WHERE HDU_PK_ID = @PKID", "@PKID", strPKID)
        Return {If(dt.Rows.Count > 0, "-1", "1"), TableXML(dt)}
    End Function

    ''' <summary>Inserts the type with the flags given, and a history row when intHist is 1.</summary>
    Public Function FnInsertAstMst(ByVal strKey As String, ByVal strMnuID As String, ByVal strXML As String, ByVal strDtTime As String, ByVal strUsrID As String, ByVal strApprove As String, ByVal strSendToEdit As String, ByVal intHist As Integer, ByVal strMode As String, ByVal strLang As String, ByVal AllowOverride As String) As String()
        Dim row As DataRow = XMLRow(strXML, Table)
        Dim strRet() As String = InsertRow(strKey, Table, Fields, row, "Approve", strApprove, "SendToEdit", strSendToEdit, "Reject", "N", "CrtdBy", strUsrID, "CrtdDt", strDtTime,
                                           "LstApprvdBy", FieldValue(row, "LSTAPPRVDBY"), "LstApprvdDt", FieldValue(row, "LSTAPPRVDDT"))
        If strRet(0) = "-1" AndAlso intHist = 1 Then strRet = WriteHist(strKey, Table, Fields, "LckTypeID", row)
        Return strRet
    End Function

    ''' <summary>
    ''' R marks the type rejected. MC on a menu with a checker sets only the pending flag strEdit, as
    ''' the change waits in the queue; otherwise the values and stamps the XML holds are written,
    ''' approved, with a history row when intHist is 1.
    ''' </summary>
    Public Function FnUpdAstMSt(ByVal strMnuID As String, ByVal strKey As String, ByVal strXML As String, ByVal strDtTime As String, ByVal strUsrID As String, ByVal AllowOverride As String, ByVal strEdit As String, ByVal intHist As Integer, ByVal strMode As String, ByVal strLang As String, ByVal strBrID As String) As String()
        Dim row As DataRow = XMLRow(strXML, Table)
        If strMode = "R" Then Return UpdateRow(strKey, Table, "", "LckTypeID", row, "Reject", "Y", "SendToEdit", "N")
        If strMode = "MC" AndAlso New TTUnAuthorized().FnChkApprv(strKey, strMnuID)(0) = "1" Then
            Return UpdateRow(strKey, Table, "", "LckTypeID", row, "SendToEdit", strEdit, "LstModBy", strUsrID, "LstModDt", strDtTime)
        End If
        Dim lstFlags As New List(Of Object) From {"Approve", "Y", "SendToEdit", "N", "Reject", "N"}
        For Each kv In Stamps.Where(Function(s) row.Table.Columns.Contains(s.Key))
            lstFlags.AddRange({kv.Value, row(kv.Key)})
        Next
        Dim strRet() As String = UpdateRow(strKey, Table, Fields, "LckTypeID", row, lstFlags.ToArray())
        If strRet(0) = "-1" AndAlso intHist = 1 Then strRet = WriteHist(strKey, Table, Fields, "LckTypeID", row)
        Return strRet
    End Function

    ''' <summary>"-1" when an approved type with this id exists.</summary>
    Public Function FnLckTypApprvChk(ByVal strKey As String, ByVal strLckTypeID As String) As String
        Return If(SelectRows(strKey, Table, "SELECT 1 FROM LCK_tTypeEnt WHERE LckTypeID = @ID AND Approve = 'Y'", "@ID", strLckTypeID).Rows.Count > 0, "-1", "0")
    End Function

    ''' <summary>"-1" when a type with this id exists that is not approved.</summary>
    Public Function FnLCKTypeEntEditChk(ByVal strKey As String, ByVal strLckTypeID As String) As String
        Return If(SelectRows(strKey, Table, "SELECT 1 FROM LCK_tTypeEnt WHERE LckTypeID = @ID AND IFNULL(Approve, '') <> 'Y'", "@ID", strLckTypeID).Rows.Count > 0, "-1", "0")
    End Function

    Public Function FnDelLckTyp(ByVal strKey As String, ByVal strLckTypeID As String, ByVal strLang As String, ByVal strBrID As String) As String()
        Return Execute(strKey, "DELETE FROM LCK_tTypeEnt WHERE LckTypeID = @ID", "@ID", strLckTypeID)
    End Function
End Class
