Public Class BL_LCKRenwCls
    Public Property ScrXmlSchema As String
    Public Property ScrXmlCaption As String
    Public Function FnRecValdtn(ByVal strKey As String, ByVal strXML As String) As String()
        Throw New NotImplementedException("Filled by the issue 'Locker renewal or closure end to end'")
    End Function
End Class
