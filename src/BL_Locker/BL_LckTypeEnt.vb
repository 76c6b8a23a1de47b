Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONO.WELNONOGEN

''' <summary>Checks a locker type screen before it is fetched or stored.</summary>
Public Class BL_LckTypeEnt
    Public Property ScrXmlSchema As String
    Public Property ScrXmlCaption As String

    ''' <summary>
    ''' "0" and the messages when a field is wrong (with SecAmtChk "Y" the bounds must be
    ''' percentages, the lower not above the upper); else "-1" when the type is not in the master
    ''' and "1" when it is.
    ''' </summary>
    Public Function FnRecValdtn(ByVal strKey As String, ByVal strXML As String) As String()
        Dim objMsg As New clsXMLMessage
        Dim colnEnt() As Collection = Nothing
        Dim ds As New DataSet
        Dim strErr As String = ""
        objMsg.FuncGetXMLString(strXML, colnEnt, ds, strErr, ScrXmlSchema)
        strErr = "<ERRMSG></ERRMSG>"
        Dim row As DataRow = ds.Tables("LCK_tTypeEnt").Rows(0)
        If row("SecAmtChk") = "Y" Then
            Dim dblLow, dblUp As Double
            Dim strLang As String = New clsWELNONOGEN().FnRtnEntColValue(colnEnt, "evUsrBrwLang")
            If Not (Double.TryParse(row("SecPercentLBound"), dblLow) AndAlso dblLow >= 0 AndAlso dblLow <= 100) Then strErr = Invalid(objMsg, strErr, "SecPercentLBound", strLang)
            If Not (Double.TryParse(row("SecPercentUBound"), dblUp) AndAlso dblUp >= dblLow AndAlso dblUp <= 100) Then strErr = Invalid(objMsg, strErr, "SecPercentUBound", strLang)
            If strErr.Contains("<MSG") Then Return {"0", strErr}
        End If
        Dim dt As DataTable = New DAComCon().FuncGetTable(strKey, "T", "SELECT 1 FROM LCK_tTypeEnt WHERE LckTypeID = @ID", "@ID", row("LckTypeID"))
        Return {If(dt.Rows.Count > 0, "1", "-1"), strErr}
    End Function

    Private Function Invalid(ByVal objMsg As clsXMLMessage, ByVal strErr As String, ByVal strField As String, ByVal strLang As String) As String
        Dim strText As String = clsXMLMessage.FnAssgnMsgParam(clsXMLMessage.FnReadCaption(ScrXmlCaption, "LCK_tTypeEnt", strField), New StrManip().FNReadResource("V002", strLang, "MSG"))
        Return objMsg.FuncAppendMessage(strErr, "V002", "VALIDATION", strText, strField)
    End Function
End Class
