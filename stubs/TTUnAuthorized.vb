' Stands in for the maker's framework (TTUnAuthorized), which can't be had: the queue of entries
' awaiting a checker.
Namespace WELNONOFRW.FRW.TTUnAuthorized
    Public Class TTUnAuthorized
        Public Function FnChkApprv(ByVal strKey As String, ByVal strMnuID As String) As String()
            Throw New NotImplementedException("Filled by the issue 'Locker types end to end'")
        End Function
        Public Function FnFetchFrmUnAuth(ByVal strKey As String, ByVal strMnuID As String, ByVal strScrMVal As String, ByVal strBrID As String) As String()
            Throw New NotImplementedException("Filled by the issue 'Locker types end to end'")
        End Function
        Public Function FnGETUnAuth(ByVal strKey As String, ByVal strPKID As String) As String()
            Throw New NotImplementedException("Filled by the issue 'Locker types end to end'")
        End Function
        Public Function FnInsertUnAuth(ByVal strKey As String, ByVal strMnuID As String, ByVal strScrMVal As String, ByVal strBrID As String, ByVal strDispFld As String, ByVal strUsrID As String, ByVal strDtTime As String, ByVal strXML As String) As String()
            Throw New NotImplementedException("Filled by the issue 'Locker types end to end'")
        End Function
        Public Function FnUpdateUnAuth(ByVal strKey As String, ByVal strMnuID As String, ByVal strScrMVal As String, ByVal strBrID As String, ByVal strDispFld As String, ByVal strXML As String, ByVal strUsrID As String, ByVal strDtTime As String) As String()
            Throw New NotImplementedException("Filled by the issue 'Locker types end to end'")
        End Function
        Public Function FnApprove(ByVal strKey As String, ByVal strMnuID As String, ByVal strScrMVal As String, ByVal strBrID As String, ByVal strUsrID As String, ByVal strDtTime As String) As String()
            Throw New NotImplementedException("Filled by the issue 'Locker types end to end'")
        End Function
        Public Function FnReject(ByVal strKey As String, ByVal strMnuID As String, ByVal strScrMVal As String, ByVal strBrID As String) As String()
            Throw New NotImplementedException("Filled by the issue 'Locker types end to end'")
        End Function
        Public Function FnDeleteUnAuth(ByVal strKey As String, ByVal strMnuID As String, ByVal strScrMVal As String, ByVal strBrID As String) As String()
            Throw New NotImplementedException("Filled by the issue 'Locker types end to end'")
        End Function
        Public Function FnDelUnAuthRecs(ByVal strKey As String, ByVal strMnuID As String, ByVal strScrMVal As String, ByVal strLang As String) As String()
            Throw New NotImplementedException("Filled by the issue 'Locker types end to end'")
        End Function
    End Class
End Namespace
