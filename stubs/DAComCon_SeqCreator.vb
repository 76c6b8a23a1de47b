' Stands in for the maker's framework (TTSeqCreator), which can't be had: a counter per purpose and branch.
Namespace WELNONOFRW.FRW.TTSeqCreator
    Public Class DAComCon_SeqCreator
        Public Function GetNextValue(ByVal strKey As String, ByVal strPurpose As String, ByVal strBrID As String) As String
            Throw New NotImplementedException("Filled by the issue 'Locker types end to end'")
        End Function
        Public Function SetNextValue(ByVal strKey As String, ByVal strValue As String, ByVal strPurpose As String, ByVal strX As String, ByVal strBrID As String) As String
            Throw New NotImplementedException("Filled by the issue 'Locker types end to end'")
        End Function
    End Class
End Namespace
