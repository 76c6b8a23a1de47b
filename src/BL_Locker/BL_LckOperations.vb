''' <summary>Checks a locker operation screen before it is fetched or stored.</summary>
Public Class BL_LckOperations
    Public Property ScrXmlSchema As String
    Public Property ScrXmlCaption As String

    ''' <summary>"-1" when the account's branch, product and number are given and OprDate, if given, is a date; else "0" and the messages.</summary>
    Public Function FnRecValdtn(ByVal strXML As String) As String()
        Dim strLang As String = ""
        Dim row As DataRow = RequestRow(strXML, ScrXmlSchema, "LCK_tOperations", strLang)
        Dim strErr As String = "<ERRMSG></ERRMSG>"
        For Each strField As String In {"BrID", "PrdID", "AcctID"}
            If row(strField) = "" Then strErr = Invalid(strErr, ScrXmlCaption, "LCK_tOperations", strField, strLang)
        Next
        If row("OprDate") <> "" AndAlso Not IsDate(row("OprDate")) Then strErr = Invalid(strErr, ScrXmlCaption, "LCK_tOperations", "OprDate", strLang)
        Return {If(strErr.Contains("<MSG"), "0", "-1"), strErr}
    End Function
End Class
