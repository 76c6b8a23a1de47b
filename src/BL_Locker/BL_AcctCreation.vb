Public Class BL_AcctCreation
    Public Property ScrXmlSchema As String
    Public Property ScrXmlCaption As String
    Public Function FnKeyvaldtn(ByVal strKey As String, ByVal strXML As String) As String()
        Throw New NotImplementedException("Filled by the issue 'Locker account opening end to end'")
    End Function
    Public Function FnChkExists(ByVal strKey As String, ByVal strXML As String) As String()
        Throw New NotImplementedException("Filled by the issue 'Locker account opening end to end'")
    End Function
End Class
