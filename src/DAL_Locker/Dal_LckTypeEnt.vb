Public Class Dal_LckTypeEnt
    Public Property ScrXmlSchema As String
    Public Function FnFetchRecStat(ByVal strKey As String, ByVal strLckTypeID As String, ByVal strBrID As String) As String()
        Throw New NotImplementedException("Filled by the issue 'Locker types end to end'")
    End Function
    Public Function Fngetdata(ByVal strScrID As String, ByVal strKey As String, ByVal strLckTypeID As String, ByVal strBrID As String) As String()
        Throw New NotImplementedException("Filled by the issue 'Locker types end to end'")
    End Function
    Public Function FnGetHist(ByVal strKey As String, ByVal strPKID As String) As String()
        Throw New NotImplementedException("Filled by the issue 'Locker types end to end'")
    End Function
    Public Function FnInsertAstMst(ByVal strKey As String, ByVal strMnuID As String, ByVal strXML As String, ByVal strDtTime As String, ByVal strUsrID As String, ByVal strApprove As String, ByVal strSendToEdit As String, ByVal intHist As Integer, ByVal strMode As String, ByVal strLang As String, ByVal AllowOverride As String) As String()
        Throw New NotImplementedException("Filled by the issue 'Locker types end to end'")
    End Function
    Public Function FnUpdAstMSt(ByVal strMnuID As String, ByVal strKey As String, ByVal strXML As String, ByVal strDtTime As String, ByVal strUsrID As String, ByVal AllowOverride As String, ByVal strEdit As String, ByVal intHist As Integer, ByVal strMode As String, ByVal strLang As String, ByVal strBrID As String) As String()
        Throw New NotImplementedException("Filled by the issue 'Locker types end to end'")
    End Function
    Public Function FnLckTypApprvChk(ByVal strKey As String, ByVal strLckTypeID As String) As String
        Throw New NotImplementedException("Filled by the issue 'Locker types end to end'")
    End Function
    Public Function FnLCKTypeEntEditChk(ByVal strKey As String, ByVal strLckTypeID As String) As String
        Throw New NotImplementedException("Filled by the issue 'Locker types end to end'")
    End Function
    Public Function FnDelLckTyp(ByVal strKey As String, ByVal strLckTypeID As String, ByVal strLang As String, ByVal strBrID As String) As String()
        Throw New NotImplementedException("Filled by the issue 'Locker types end to end'")
    End Function
End Class
