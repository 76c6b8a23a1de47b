Public Class BL_LckTypeEnt
    Public Property ScrXmlSchema As String
    Public Property ScrXmlCaption As String
    Public Function FnRecValdtn(ByVal strKey As String, ByVal strXML As String) As String()
        Throw New NotImplementedException("Filled by the issue 'Locker types end to end'")
    End Function
End Class
