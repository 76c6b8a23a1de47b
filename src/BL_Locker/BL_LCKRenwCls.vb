''' <summary>Checks a renewal or closure screen before it is fetched or stored.</summary>
Public Class BL_LCKRenwCls
    Public Property ScrXmlSchema As String
    Public Property ScrXmlCaption As String

    ''' <summary>
    ''' "-1" when the account's branch, product and number are given and OpeningDt and ExpiryDt,
    ''' where given, are dates with the expiry after the opening; else "0" and the messages.
    ''' </summary>
    Public Function FnRecValdtn(ByVal strKey As String, ByVal strXML As String) As String()
        Dim strLang As String = ""
        Dim row As DataRow = RequestRow(strXML, ScrXmlSchema, "LCK_tInstEnt", strLang)
        Dim strErr As String = "<ERRMSG></ERRMSG>"
        For Each strField As String In {"BrID", "PrdID", "AcctID"}
            If row(strField) = "" Then strErr = Invalid(strErr, ScrXmlCaption, "LCK_tInstEnt", strField, strLang)
        Next
        If row("OpeningDt") <> "" AndAlso Not IsDate(row("OpeningDt")) Then strErr = Invalid(strErr, ScrXmlCaption, "LCK_tInstEnt", "OpeningDt", strLang)
        If row("ExpiryDt") <> "" AndAlso Not (IsDate(row("ExpiryDt")) AndAlso (Not IsDate(row("OpeningDt")) OrElse CDate(row("ExpiryDt")) > CDate(row("OpeningDt")))) Then
            strErr = Invalid(strErr, ScrXmlCaption, "LCK_tInstEnt", "ExpiryDt", strLang)
        End If
        Return {If(strErr.Contains("<MSG"), "0", "-1"), strErr}
    End Function
End Class
