Public Class DAL_LckOperations
    Public Property ScrXmlSchema As String
    Public Function FnGetPrdID(ByVal strKey As String, ByVal strMnuID As String) As String()
        Throw New NotImplementedException("Filled by the issue 'Locker operations end to end'")
    End Function
    Public Function FnFetchRecStatus(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strLckOprId As String) As String()
        Throw New NotImplementedException("Filled by the issue 'Locker operations end to end'")
    End Function
    Public Function Fngetdata(ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strKey As String, ByVal strLckOprId As String) As String()
        Throw New NotImplementedException("Filled by the issue 'Locker operations end to end'")
    End Function
    Public Function FnViewOperations(ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strLckOprId As String, ByVal strKey As String, ByVal strLang As String) As String()
        Throw New NotImplementedException("Filled by the issue 'Locker operations end to end'")
    End Function
    Public Function FnGetHist(ByVal strKey As String, ByVal strPKID As String, ByVal strLang As String) As String()
        Throw New NotImplementedException("Filled by the issue 'Locker operations end to end'")
    End Function
    Public Function FnInsLockerOprtns(ByVal strKey As String, ByVal strXML As String, ByVal strDtTime As String, ByVal strUsrID As String, ByVal strApprove As String, ByVal strSendToEdit As String, ByVal intHist As Integer, ByVal strMnuID As String, ByVal strOprtn As String, ByVal strLang As String, ByVal AllowOverride As String, ByVal strChkApprv As String) As String()
        Throw New NotImplementedException("Filled by the issue 'Locker operations end to end'")
    End Function
    Public Function FnUPDopertions(ByVal strKey As String, ByVal strXML As String, ByVal strDtTime As String, ByVal strUsrID As String, ByVal AllowOverride As String, ByVal strEdit As String, ByVal intHist As Integer, ByVal strMnuID As String, ByVal strOprtn As String, ByVal strLang As String, ByVal strChkApprv As String) As String()
        Throw New NotImplementedException("Filled by the issue 'Locker operations end to end'")
    End Function
    Public Function FnDelLockerOperations(ByVal strKey As String, ByVal strMnuID As String, ByVal strXML As String, ByVal strOprtn As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strLckOprId As String, ByVal strLang As String) As String()
        Throw New NotImplementedException("Filled by the issue 'Locker operations end to end'")
    End Function
End Class
