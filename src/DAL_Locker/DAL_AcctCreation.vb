Public Class DAL_AcctCreation
    Public Property ScrXmlSchema As String
    Public Function FunGetAutoGenPurp(ByVal strKey As String, ByVal strPrdID As String) As String()
        Throw New NotImplementedException("Filled by the issue 'Locker account opening end to end'")
    End Function
    Public Function FnTenure(ByVal strKey As String, ByVal strPrdID As String) As String()
        Throw New NotImplementedException("Filled by the issue 'Locker account opening end to end'")
    End Function
    Public Function FnFetchChrgeID(ByVal strKey As String, ByVal strPrdID As String) As String()
        Throw New NotImplementedException("Filled by the issue 'Locker account opening end to end'")
    End Function
    Public Function FnFetchRecStatus(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
        Throw New NotImplementedException("Filled by the issue 'Locker account opening end to end'")
    End Function
    Public Function Fn_LCK_sSelAcctDetl(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String
        Throw New NotImplementedException("Filled by the issue 'Locker account opening end to end'")
    End Function
    Public Function FN_LCK_sSelAcctInst_H(ByVal strKey As String, ByVal strPKID As String) As DataSet
        Throw New NotImplementedException("Filled by the issue 'Locker account opening end to end'")
    End Function
    Public Function Func_LCK_sINSCtrlAcctMst(ByVal strKey As String, ByVal strXML As String, ByVal strHist As String, ByVal AllowOverride As String, ByVal strOprtn As String) As String()
        Throw New NotImplementedException("Filled by the issue 'Locker account opening end to end'")
    End Function
    Public Function FN_LCK_sUPDCtrlAcctMst(ByVal strKey As String, ByVal strXML As String, ByVal AllowOverride As String, ByVal strEdit As String, ByVal strApprove As String, ByVal strOprtn As String, ByVal strCaption As String) As String()
        Throw New NotImplementedException("Filled by the issue 'Locker account opening end to end'")
    End Function
    Public Function Fn_LCK_sAcctEnt_AppChk(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String
        Throw New NotImplementedException("Filled by the issue 'Locker account opening end to end'")
    End Function
    Public Function Fn_LCK_sAcctInst_DEL(ByVal strKey As String, ByVal strMnuID As String, ByVal strXML As String, ByVal strOprtn As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strLang As String) As String()
        Throw New NotImplementedException("Filled by the issue 'Locker account opening end to end'")
    End Function
    Public Function FnGetPrdID(ByVal strKey As String, ByVal strMnuID As String) As String()
        Throw New NotImplementedException("Filled by the issue 'Locker account opening end to end'")
    End Function
    Public Function FnFetchCusDetl(ByVal strXML As String, ByVal strKey As String, ByVal strBrID As String, ByVal strCusID As String) As String()
        Throw New NotImplementedException("Filled by the issue 'Locker account opening end to end'")
    End Function
End Class
