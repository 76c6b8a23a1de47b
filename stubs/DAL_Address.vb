' Stands in for the maker's framework (TTDraft), which can't be had: the address rows of SAM_tAddDetl.
Namespace WELNONOFRW.FRW.TTDraft
    Public Class DAL_Address
        Public Function FuncFetchAddDetail(ByVal strKey As String, ByVal strID As String, ByVal strPurpose As String, ByVal strSubID As String) As String()
            Throw New NotImplementedException("Filled by the issue 'Locker account opening end to end'")
        End Function
        Public Function FuncFetchAddDetail_H(ByVal strKey As String, ByVal strID As String, ByVal strPurpose As String, ByVal strSubID As String) As String()
            Throw New NotImplementedException("Filled by the issue 'Locker account opening end to end'")
        End Function
        Public Function FuncViewAddDetail(ByVal strKey As String, ByVal strID As String, ByVal strPurpose As String, ByVal strSubID As String) As String()
            Throw New NotImplementedException("Filled by the issue 'Locker account opening end to end'")
        End Function
        Public Function FuncSetToDB(ByVal strKey As String, ByVal strXML As String, ByVal strFlag As String, ByVal strFlag2 As String) As String()
            Throw New NotImplementedException("Filled by the issue 'Locker account opening end to end'")
        End Function
    End Class
End Namespace
