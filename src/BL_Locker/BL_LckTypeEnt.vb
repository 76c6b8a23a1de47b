Imports TTDataAccess.FRW.TTDataAccess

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
        Dim strLang As String = ""
        Dim row As DataRow = RequestRow(strXML, ScrXmlSchema, "LCK_tTypeEnt", strLang)
        Dim strErr As String = "<ERRMSG></ERRMSG>"
        If row("SecAmtChk") = "Y" Then
            Dim dblLow, dblUp As Double
            If Not (Double.TryParse(row("SecPercentLBound"), dblLow) AndAlso dblLow >= 0 AndAlso dblLow <= 100) Then strErr = Invalid(strErr, ScrXmlCaption, "LCK_tTypeEnt", "SecPercentLBound", strLang)
            If Not (Double.TryParse(row("SecPercentUBound"), dblUp) AndAlso dblUp >= dblLow AndAlso dblUp <= 100) Then strErr = Invalid(strErr, ScrXmlCaption, "LCK_tTypeEnt", "SecPercentUBound", strLang)
            If strErr.Contains("<MSG") Then Return {"0", strErr}
        End If
        Dim dt As DataTable = New DAComCon().FuncGetTable(strKey, "T", "SELECT 1 FROM LCK_tTypeEnt WHERE LckTypeID = @ID", "@ID", row("LckTypeID"))
        Return {If(dt.Rows.Count > 0, "1", "-1"), strErr}
    End Function
End Class
