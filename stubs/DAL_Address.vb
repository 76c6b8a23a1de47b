' Stands in for the maker's framework (TTDraft), which can't be had: the address rows of
' SAM_tAddDetl, keyed by PURPOSE ("CUS" with a customer id, "LCKACCT" with an account's ScrMVal),
' ID, SUBID and ADDTYPE.
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports UnAuth = WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized

Namespace WELNONOFRW.FRW.TTDraft
    Public Class DAL_Address
        Private ReadOnly arrCols() As String = Split("PURPOSE, ID, SUBID, ADDTYPE, ADDRESS1, ADDRESS2, CITY, PINCODE, APPROVE, SENDTOEDIT, REJECT, CRTDBY, CRTDDT, LSTMODBY, LSTMODDT, LSTAPPRVDBY, LSTAPPRVDDT", ", ")

        ''' <summary>"-1" and every address row of the id under the purpose, each with an empty STATUS for the screen.</summary>
        Public Function FuncFetchAddDetail(ByVal strKey As String, ByVal strID As String, ByVal strPurpose As String, ByVal strSubID As String) As String()
            Return Fetch(strKey, strID, strPurpose, "")
        End Function

        ''' <summary>"-1" and the approved address rows.</summary>
        Public Function FuncFetchAddDetail_H(ByVal strKey As String, ByVal strID As String, ByVal strPurpose As String, ByVal strSubID As String) As String()
            Return Fetch(strKey, strID, strPurpose, " AND APPROVE = 'Y'")
        End Function

        Public Function FuncViewAddDetail(ByVal strKey As String, ByVal strID As String, ByVal strPurpose As String, ByVal strSubID As String) As String()
            Return Fetch(strKey, strID, strPurpose, " AND APPROVE = 'Y'")
        End Function

        ''' <summary>
        ''' Writes each ITEMDET row under its key, inserted when new, else updated, with the columns
        ''' it holds; strFlag2 "A" writes them approved.
        ''' </summary>
        Public Function FuncSetToDB(ByVal strKey As String, ByVal strXML As String, ByVal strFlag As String, ByVal strFlag2 As String) As String()
            Dim ds As DataSet = New StrManip().FnXMLToDS(strXML, "")
            If ds.Tables.Count = 0 Then Return {"-1", ""}
            If strFlag2 = "A" Then
                For Each strFlagCol As String In {"APPROVE", "SENDTOEDIT", "REJECT"}
                    If Not ds.Tables(0).Columns.Contains(strFlagCol) Then ds.Tables(0).Columns.Add(strFlagCol)
                    For Each row As DataRow In ds.Tables(0).Rows
                        row(strFlagCol) = If(strFlagCol = "APPROVE", "Y", "N")
                    Next
                Next
            End If
            For Each row As DataRow In ds.Tables(0).Rows
                Dim lstCols As List(Of String) = arrCols.Where(Function(c) row.Table.Columns.Contains(c)).ToList()
                Dim lstParam As New List(Of Object)
                For Each strCol As String In lstCols
                    lstParam.AddRange({"@" & strCol, row(strCol)})
                Next
                Dim strSet As String = String.Join(", ", lstCols.Where(Function(c) Not {"PURPOSE", "ID", "SUBID", "ADDTYPE"}.Contains(c)).Select(Function(c) c & " = excluded." & c))
                UnAuth.Execute(strKey, "INSERT INTO SAM_tAddDetl (" & String.Join(", ", lstCols) & ") VALUES (@" & String.Join(", @", lstCols) & ") ON CONFLICT (PURPOSE, ID, SUBID, ADDTYPE) DO UPDATE SET " & strSet, lstParam.ToArray())
            Next
            Return {"-1", ""}
        End Function

        Private Function Fetch(ByVal strKey As String, ByVal strID As String, ByVal strPurpose As String, ByVal strFilter As String) As String()
            Dim dt As DataTable = New DAComCon().FuncGetTable(strKey, "ITEMDET", "SELECT SUBID, ADDTYPE, ADDRESS1, ADDRESS2, CITY, PINCODE, '' AS STATUS FROM SAM_tAddDetl WHERE PURPOSE = @Purpose AND ID = @ID" & strFilter & " ORDER BY SUBID, ADDTYPE", "@Purpose", strPurpose, "@ID", strID)
            Return {"-1", UnAuth.ToXML(dt)}
        End Function
    End Class
End Namespace
