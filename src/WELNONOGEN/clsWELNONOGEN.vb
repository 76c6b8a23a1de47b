''' <summary>The entity values of a request, as the product's general module reads and changes them.</summary>
Public Class clsWELNONOGEN
    ''' <summary>The value of the entity item strName, or "".</summary>
    Public Function FnRtnEntColValue(ByVal Coln() As Collection, ByVal strName As String) As String
        For Each itm As Collection In Coln
            If itm("NAME") = strName Then Return itm("INNERTEXT")
        Next
        Return ""
    End Function

    ''' <summary>Sets the entity item strName to strValue, adding the item when the request had none.</summary>
    Public Function FnChngEntColValues(ByRef Coln() As Collection, ByVal strName As String, ByVal strValue As String) As Boolean
        For Each itm As Collection In Coln
            If itm("NAME") = strName Then
                itm.Remove("INNERTEXT")
                itm.Add(strValue, "INNERTEXT")
                Return True
            End If
        Next
        Dim itmNew As New Collection
        itmNew.Add(strName, "NAME")
        itmNew.Add(strValue, "INNERTEXT")
        ReDim Preserve Coln(Coln.Length)
        Coln(Coln.Length - 1) = itmNew
        Return True
    End Function
End Class
