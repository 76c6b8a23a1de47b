' Stands in for the maker's framework (TTDraft), which can't be had: drafts of a screen in
' FRW_tDraft, each with its own HDU_PK_ID.
Imports TTDataAccess.FRW.TTDataAccess
Imports UnAuth = WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized

Namespace WELNONOFRW.FRW.TTDraft
    Public Class DAL_Draft
        Public Function FnInsertDraft(ByVal strKey As String, ByVal strMnuID As String, ByVal strScrMVal As String, ByVal strBrID As String, ByVal strDispFld As String, ByVal strXML As String, ByVal strUsrID As String, ByVal strDtTime As String) As String()
            Return UnAuth.Execute(strKey, "INSERT INTO FRW_tDraft (MnuID, ScrMVal, BrID, DispFld, MkrID, MkrDt, ScrXML) VALUES (@MnuID, @ScrMVal, @BrID, @DispFld, @MkrID, @MkrDt, @ScrXML)",
                                          "@MnuID", strMnuID, "@ScrMVal", strScrMVal, "@BrID", strBrID, "@DispFld", strDispFld, "@MkrID", strUsrID, "@MkrDt", strDtTime, "@ScrXML", strXML)
        End Function

        Public Function FnUpdateDraft(ByVal strKey As String, ByVal strPKID As String, ByVal strDispFld As String, ByVal strXML As String, ByVal strUsrID As String, ByVal strDtTime As String) As String()
            Return UnAuth.Execute(strKey, "UPDATE FRW_tDraft SET DispFld = @DispFld, ScrXML = @ScrXML, MkrID = @MkrID, MkrDt = @MkrDt WHERE HDU_PK_ID = @PKID",
                                          "@PKID", strPKID, "@DispFld", strDispFld, "@MkrID", strUsrID, "@MkrDt", strDtTime, "@ScrXML", strXML)
        End Function

        Public Function FnDeleteDraft(ByVal strKey As String, ByVal strPKID As String) As String()
            Return UnAuth.Execute(strKey, "DELETE FROM FRW_tDraft WHERE HDU_PK_ID = @PKID", "@PKID", strPKID)
        End Function

        ''' <summary>The draft, its first cell the screen XML.</summary>
        Public Function FnGetDraft(ByVal strKey As String, ByVal strPKID As String) As String()
            Dim dt As DataTable = New DAComCon().FuncGetTable(strKey, "DRAFT", "SELECT ScrXML, HDU_PK_ID, MnuID, ScrMVal, BrID, DispFld, MkrID, MkrDt FROM FRW_tDraft WHERE HDU_PK_ID = @PKID", "@PKID", strPKID)
            Return {If(dt.Rows.Count > 0, "-1", "0"), UnAuth.ToXML(dt)}
        End Function
    End Class
End Namespace
