Public Class BL_LckOperations
    Public Property ScrXmlSchema As String
    Public Property ScrXmlCaption As String
    Public Function FnRecValdtn(ByVal strXML As String) As String()
        Throw New NotImplementedException("Filled by the issue 'Locker operations end to end'")
    End Function
End Class
