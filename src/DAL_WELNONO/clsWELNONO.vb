Imports WELNONOFRW.FRW.CBS_Config

''' <summary>The product's general data module: the database setting, list items and the record state of a screen.</summary>
Public Class clsWELNONO
    Public Function GetCnStr() As String
        Return New CBS_Config().GetCnStr()
    End Function

    Public Function FuncInitComp() As Boolean
        Throw New NotImplementedException("Filled by the issue 'Locker types end to end'")
    End Function

    Public Function FnRtnListItem(ByVal strKey As String, ByVal strPurpose As String, ByVal colValues As Collection, ByVal colParams As Collection) As DataSet
        Throw New NotImplementedException("Filled by the issue 'Locker types end to end'")
    End Function

    Public Function FnReturnRecStatusEnt(ByVal strKey As String, ByVal strLang As String, ByVal strMnuID As String, ByVal strScrMVal As String, ByRef Coln() As Collection, ByVal strOprtn As String, ByVal strBrID As String, ByVal strShown As String, ByVal strDeleted As String) As Boolean
        Throw New NotImplementedException("Filled by the issue 'Locker types end to end'")
    End Function
End Class
