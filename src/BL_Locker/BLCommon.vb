Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONO.WELNONOGEN

''' <summary>What the locker BLs share: a screen request's first row of a table, and the V002 message of a wrong field.</summary>
Friend Module BLCommon
    ''' <summary>Row 0 of strTable in the request, read with the screen's schema; strLang gets the user's language.</summary>
    Friend Function RequestRow(ByVal strXML As String, ByVal strSchema As String, ByVal strTable As String, ByRef strLang As String) As DataRow
        Dim colnEnt() As Collection = Nothing
        Dim ds As New DataSet
        Call New clsXMLMessage().FuncGetXMLString(strXML, colnEnt, ds, "", strSchema)
        strLang = New clsWELNONOGEN().FnRtnEntColValue(colnEnt, "evUsrBrwLang")
        Return ds.Tables(strTable).Rows(0)
    End Function

    ''' <summary>strErr with one V002 more, naming the field by its caption.</summary>
    Friend Function Invalid(ByVal strErr As String, ByVal strCaption As String, ByVal strTable As String, ByVal strField As String, ByVal strLang As String) As String
        Dim strText As String = clsXMLMessage.FnAssgnMsgParam(clsXMLMessage.FnReadCaption(strCaption, strTable, strField), New StrManip().FNReadResource("V002", strLang, "MSG"))
        Return New clsXMLMessage().FuncAppendMessage(strErr, "V002", "VALIDATION", strText, strField)
    End Function
End Module
