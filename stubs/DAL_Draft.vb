' Stands in for the maker's framework (TTDraft), which can't be had: drafts of a screen.
Namespace WELNONOFRW.FRW.TTDraft
    Public Class DAL_Draft
        Public Function FnInsertDraft(ByVal strKey As String, ByVal strMnuID As String, ByVal strScrMVal As String, ByVal strBrID As String, ByVal strDispFld As String, ByVal strXML As String, ByVal strUsrID As String, ByVal strDtTime As String) As String()
            Throw New NotImplementedException("Filled by the issue 'Locker types end to end'")
        End Function
        Public Function FnUpdateDraft(ByVal strKey As String, ByVal strPKID As String, ByVal strDispFld As String, ByVal strXML As String, ByVal strUsrID As String, ByVal strDtTime As String) As String()
            Throw New NotImplementedException("Filled by the issue 'Locker types end to end'")
        End Function
        Public Function FnDeleteDraft(ByVal strKey As String, ByVal strPKID As String) As String()
            Throw New NotImplementedException("Filled by the issue 'Locker types end to end'")
        End Function
        Public Function FnGetDraft(ByVal strKey As String, ByVal strPKID As String) As String()
            Throw New NotImplementedException("Filled by the issue 'Locker types end to end'")
        End Function
    End Class
End Namespace
