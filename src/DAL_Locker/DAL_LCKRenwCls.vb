Public Class DAL_LCKRenwCls
    Public Function FnGetPrdID(ByVal strKey As String, ByVal strMnuID As String) As String()
        Throw New NotImplementedException("Filled by the issue 'Locker renewal or closure end to end'")
    End Function
    Public Function FnGetData(ByVal strKey As String, ByVal strBrID As String, ByVal strAcctID As String, ByVal strPrdID As String, ByVal strOprtn As String) As String()
        Throw New NotImplementedException("Filled by the issue 'Locker renewal or closure end to end'")
    End Function
    Public Function FnFetchRecStatus(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
        Throw New NotImplementedException("Filled by the issue 'Locker renewal or closure end to end'")
    End Function
    Public Function FnGetHist(ByVal strKey As String, ByVal strPKID As String) As String()
        Throw New NotImplementedException("Filled by the issue 'Locker renewal or closure end to end'")
    End Function
    Public Function FnGetDesc(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
        Throw New NotImplementedException("Filled by the issue 'Locker renewal or closure end to end'")
    End Function
    Public Function FnUPDLckRenwCls(ByVal strMnuID As String, ByVal strKey As String, ByVal strXML As String, ByVal strDtTime As String, ByVal strUsrID As String, ByVal strFlag As String, ByVal intHist As Integer, ByVal strOprtn As String, ByVal strLang As String) As String()
        Throw New NotImplementedException("Filled by the issue 'Locker renewal or closure end to end'")
    End Function
    Public Function FnDelRenwCls(ByVal strKey As String, ByVal strMnuID As String, ByVal strXML As String, ByVal strOprtn As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strLang As String) As String()
        Throw New NotImplementedException("Filled by the issue 'Locker renewal or closure end to end'")
    End Function
End Class
