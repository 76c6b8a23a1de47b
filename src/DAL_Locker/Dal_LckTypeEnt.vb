Imports WELNONOFRW.FRW.TTUnAuthorized

''' <summary>The locker type master LCK_tTypeEnt and its history LCK_tTypeEnt_H.</summary>
Public Class Dal_LckTypeEnt
    Private Const Fields As String = "LckTypeID, LckTypeDesc, BrID, SecAmtChk, SecPercentLBound, SecPercentUBound"
    ''' <summary>The stamp columns a screen XML may carry, and the master's columns they fill.</summary>
    Private Shared ReadOnly Stamps As New Dictionary(Of String, String) From {{"LSTMODBY", "LstModBy"}, {"LSTMODDT", "LstModDt"}, {"LSTAPPRVDBY", "LstApprvdBy"}, {"LSTAPPRVDDT", "LstApprvdDt"}}

    Public Property ScrXmlSchema As String

    ''' <summary>"1" and the record's SendToEdit, LstModBy and LstModDt when it is found, else "0".</summary>
    Public Function FnFetchRecStat(ByVal strKey As String, ByVal strLckTypeID As String, ByVal strBrID As String) As String()
        Dim dt As DataTable = SelectRows(strKey, "LCK_tTypeEnt", "SELECT SendToEdit, LstModBy, LstModDt FROM LCK_tTypeEnt WHERE LckTypeID = @ID", "@ID", strLckTypeID)
        Return {If(dt.Rows.Count > 0, "1", "0"), TableXML(dt)}
    End Function

    ''' <summary>"-1" and the record, "1" when it is not found.</summary>
    Public Function Fngetdata(ByVal strScrID As String, ByVal strKey As String, ByVal strLckTypeID As String, ByVal strBrID As String) As String()
        Dim dt As DataTable = SelectRows(strKey, "LCK_tTypeEnt", "SELECT " & Fields & " FROM LCK_tTypeEnt WHERE LckTypeID = @ID", "@ID", strLckTypeID)
        Return {If(dt.Rows.Count > 0, "-1", "1"), TableXML(dt)}
    End Function

    ''' <summary>"-1" and the history row with that HDU_PK_ID, "1" when there is none.</summary>
    Public Function FnGetHist(ByVal strKey As String, ByVal strPKID As String) As String()
        Dim dt As DataTable = SelectRows(strKey, "LCK_tTypeEnt", "SELECT " & Fields & " FROM LCK_tTypeEnt_H WHERE HDU_PK_ID = @PKID", "@PKID", strPKID)
        Return {If(dt.Rows.Count > 0, "-1", "1"), TableXML(dt)}
    End Function

    ''' <summary>Inserts the type with the flags given, and a history row when intHist is 1.</summary>
    Public Function FnInsertAstMst(ByVal strKey As String, ByVal strMnuID As String, ByVal strXML As String, ByVal strDtTime As String, ByVal strUsrID As String, ByVal strApprove As String, ByVal strSendToEdit As String, ByVal intHist As Integer, ByVal strMode As String, ByVal strLang As String, ByVal AllowOverride As String) As String()
        Dim row As DataRow = XMLRow(strXML, "LCK_tTypeEnt")
        Dim lstParam As List(Of Object) = FieldParams(row)
        lstParam.AddRange({"@Approve", strApprove, "@SendToEdit", strSendToEdit, "@CrtdBy", strUsrID, "@CrtdDt", strDtTime, "@LstApprvdBy", FieldValue(row, "LSTAPPRVDBY"), "@LstApprvdDt", FieldValue(row, "LSTAPPRVDDT")})
        Dim strRet() As String = Execute(strKey, "INSERT INTO LCK_tTypeEnt (" & Fields & ", Approve, SendToEdit, Reject, CrtdBy, CrtdDt, LstApprvdBy, LstApprvdDt) VALUES (@" & Replace(Fields, ", ", ", @") & ", @Approve, @SendToEdit, 'N', @CrtdBy, @CrtdDt, @LstApprvdBy, @LstApprvdDt)", lstParam.ToArray())
        If strRet(0) = "-1" AndAlso intHist = 1 Then strRet = WriteHist(strKey, row("LckTypeID"))
        Return strRet
    End Function

    ''' <summary>
    ''' R marks the type rejected. MC on a menu with a checker sets only the pending flag strEdit, as
    ''' the change waits in the queue; otherwise the values and stamps the XML holds are written,
    ''' approved, with a history row when intHist is 1.
    ''' </summary>
    Public Function FnUpdAstMSt(ByVal strMnuID As String, ByVal strKey As String, ByVal strXML As String, ByVal strDtTime As String, ByVal strUsrID As String, ByVal AllowOverride As String, ByVal strEdit As String, ByVal intHist As Integer, ByVal strMode As String, ByVal strLang As String, ByVal strBrID As String) As String()
        Dim row As DataRow = XMLRow(strXML, "LCK_tTypeEnt")
        If strMode = "R" Then
            Return Execute(strKey, "UPDATE LCK_tTypeEnt SET Reject = 'Y', SendToEdit = 'N' WHERE LckTypeID = @LckTypeID", "@LckTypeID", row("LckTypeID"))
        End If
        If strMode = "MC" AndAlso New TTUnAuthorized().FnChkApprv(strKey, strMnuID)(0) = "1" Then
            Return Execute(strKey, "UPDATE LCK_tTypeEnt SET SendToEdit = @Edit, LstModBy = @By, LstModDt = @Dt WHERE LckTypeID = @LckTypeID", "@Edit", strEdit, "@By", strUsrID, "@Dt", strDtTime, "@LckTypeID", row("LckTypeID"))
        End If
        Dim lstParam As List(Of Object) = FieldParams(row)
        Dim strSet As String = String.Join(", ", Split(Fields, ", ").Where(Function(f) row.Table.Columns.Contains(f)).Select(Function(f) f & " = @" & f))
        For Each kv In Stamps.Where(Function(s) row.Table.Columns.Contains(s.Key))
            strSet &= ", " & kv.Value & " = @" & kv.Value
            lstParam.AddRange({"@" & kv.Value, row(kv.Key)})
        Next
        lstParam.AddRange({"@Edit", strEdit})
        Dim strRet() As String = Execute(strKey, "UPDATE LCK_tTypeEnt SET " & strSet & ", Approve = 'Y', SendToEdit = @Edit, Reject = 'N' WHERE LckTypeID = @LckTypeID", lstParam.ToArray())
        If strRet(0) = "-1" AndAlso intHist = 1 Then strRet = WriteHist(strKey, row("LckTypeID"))
        Return strRet
    End Function

    ''' <summary>"-1" when an approved type with this id exists.</summary>
    Public Function FnLckTypApprvChk(ByVal strKey As String, ByVal strLckTypeID As String) As String
        Return If(SelectRows(strKey, "T", "SELECT 1 FROM LCK_tTypeEnt WHERE LckTypeID = @ID AND Approve = 'Y'", "@ID", strLckTypeID).Rows.Count > 0, "-1", "0")
    End Function

    ''' <summary>"-1" when a type with this id exists that is not approved.</summary>
    Public Function FnLCKTypeEntEditChk(ByVal strKey As String, ByVal strLckTypeID As String) As String
        Return If(SelectRows(strKey, "T", "SELECT 1 FROM LCK_tTypeEnt WHERE LckTypeID = @ID AND IFNULL(Approve, '') <> 'Y'", "@ID", strLckTypeID).Rows.Count > 0, "-1", "0")
    End Function

    Public Function FnDelLckTyp(ByVal strKey As String, ByVal strLckTypeID As String, ByVal strLang As String, ByVal strBrID As String) As String()
        Return Execute(strKey, "DELETE FROM LCK_tTypeEnt WHERE LckTypeID = @ID", "@ID", strLckTypeID)
    End Function

    Private Function FieldParams(ByVal row As DataRow) As List(Of Object)
        Dim lstParam As New List(Of Object)
        For Each strField As String In Split(Fields, ", ")
            lstParam.AddRange({"@" & strField, FieldValue(row, strField)})
        Next
        Return lstParam
    End Function

    Private Function WriteHist(ByVal strKey As String, ByVal strLckTypeID As String) As String()
        Const Cols As String = Fields & ", Approve, SendToEdit, Reject, CrtdBy, CrtdDt, LstModBy, LstModDt, LstApprvdBy, LstApprvdDt"
        Return Execute(strKey, "INSERT INTO LCK_tTypeEnt_H (" & Cols & ") SELECT " & Cols & " FROM LCK_tTypeEnt WHERE LckTypeID = @ID", "@ID", strLckTypeID)
    End Function
End Class
