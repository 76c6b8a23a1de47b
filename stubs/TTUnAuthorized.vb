' Stands in for the maker's framework (TTUnAuthorized), which can't be had: the queue of entries
' awaiting a checker, in FRW_tUnAuth, keyed by menu and ScrMVal.
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper

Namespace WELNONOFRW.FRW.TTUnAuthorized
    Public Class TTUnAuthorized
        Private ReadOnly objTxn As New DAComCon
        Private Const SelEntry As String = "SELECT ScrXML, HDU_PK_ID, BrID, DispFld, MkrID, MkrDt FROM FRW_tUnAuth "

        ''' <summary>"1" when the menu needs a checker (SYS_tMenu.ChkApprv "Y"), else "0".</summary>
        Public Function FnChkApprv(ByVal strKey As String, ByVal strMnuID As String) As String()
            Dim dt As DataTable = objTxn.FuncGetTable(strKey, "MENU", "SELECT ChkApprv FROM SYS_tMenu WHERE MnuID = @MnuID", "@MnuID", strMnuID)
            Return {If(dt.Rows.Count > 0 AndAlso dt.Rows(0)("ChkApprv") = "Y", "1", "0"), ""}
        End Function

        ''' <summary>"0" nothing pending; "1" and the entry; "6" an entry made at another branch than strBrID.</summary>
        Public Function FnFetchFrmUnAuth(ByVal strKey As String, ByVal strMnuID As String, ByVal strScrMVal As String, ByVal strBrID As String) As String()
            Dim dt As DataTable = PendingEntry(strKey, strMnuID, strScrMVal)
            If dt.Rows.Count = 0 Then Return {"0", ""}
            If dt.Rows(0)("BrID") <> strBrID Then Return {"6", ""}
            Return {"1", ToXML(dt)}
        End Function

        Public Function FnGETUnAuth(ByVal strKey As String, ByVal strPKID As String) As String()
            Dim dt As DataTable = objTxn.FuncGetTable(strKey, "UNAUTH", SelEntry & "WHERE HDU_PK_ID = @PKID", "@PKID", strPKID)
            Return {If(dt.Rows.Count > 0, "-1", "0"), ToXML(dt)}
        End Function

        Public Function FnInsertUnAuth(ByVal strKey As String, ByVal strMnuID As String, ByVal strScrMVal As String, ByVal strBrID As String, ByVal strDispFld As String, ByVal strUsrID As String, ByVal strDtTime As String, ByVal strXML As String) As String()
            Return Execute(strKey, "INSERT INTO FRW_tUnAuth (MnuID, ScrMVal, BrID, DispFld, MkrID, MkrDt, ScrXML) VALUES (@MnuID, @ScrMVal, @BrID, @DispFld, @MkrID, @MkrDt, @ScrXML)",
                           "@MnuID", strMnuID, "@ScrMVal", strScrMVal, "@BrID", strBrID, "@DispFld", strDispFld, "@MkrID", strUsrID, "@MkrDt", strDtTime, "@ScrXML", strXML)
        End Function

        Public Function FnUpdateUnAuth(ByVal strKey As String, ByVal strMnuID As String, ByVal strScrMVal As String, ByVal strBrID As String, ByVal strDispFld As String, ByVal strXML As String, ByVal strUsrID As String, ByVal strDtTime As String) As String()
            Return Execute(strKey, "UPDATE FRW_tUnAuth SET DispFld = @DispFld, ScrXML = @ScrXML, MkrID = @MkrID, MkrDt = @MkrDt WHERE MnuID = @MnuID AND ScrMVal = @ScrMVal",
                           "@MnuID", strMnuID, "@ScrMVal", strScrMVal, "@DispFld", strDispFld, "@MkrID", strUsrID, "@MkrDt", strDtTime, "@ScrXML", strXML)
        End Function

        ''' <summary>
        ''' "1" and the entry with the approver and the approval time as two more columns; "2" nothing
        ''' pending; "3" strUsrID made the entry; "4" it was made at another branch. Deletes nothing.
        ''' </summary>
        Public Function FnApprove(ByVal strKey As String, ByVal strMnuID As String, ByVal strScrMVal As String, ByVal strBrID As String, ByVal strUsrID As String, ByVal strDtTime As String) As String()
            Dim dt As DataTable = PendingEntry(strKey, strMnuID, strScrMVal)
            If dt.Rows.Count = 0 Then Return {"2", ""}
            If dt.Rows(0)("MkrID") = strUsrID Then Return {"3", ""}
            If dt.Rows(0)("BrID") <> strBrID Then Return {"4", ""}
            Dim dtApp As DataTable = dt.DefaultView.ToTable("APPROVE", False, "ScrXML")
            dtApp.Columns.Add("LSTAPPRVDBY")
            dtApp.Columns.Add("LSTAPPRVDDT")
            dtApp.Rows(0)("LSTAPPRVDBY") = strUsrID
            dtApp.Rows(0)("LSTAPPRVDDT") = strDtTime
            Return {"1", ToXML(dtApp)}
        End Function

        ''' <summary>"-1" when a pending entry was removed, else "0".</summary>
        Public Function FnReject(ByVal strKey As String, ByVal strMnuID As String, ByVal strScrMVal As String, ByVal strBrID As String) As String()
            Return Execute(strKey, "DELETE FROM FRW_tUnAuth WHERE MnuID = @MnuID AND ScrMVal = @ScrMVal", "@MnuID", strMnuID, "@ScrMVal", strScrMVal)
        End Function

        Public Function FnDeleteUnAuth(ByVal strKey As String, ByVal strMnuID As String, ByVal strScrMVal As String, ByVal strBrID As String) As String()
            FnReject(strKey, strMnuID, strScrMVal, strBrID)
            Return {"-1", ""}
        End Function

        Public Function FnDelUnAuthRecs(ByVal strKey As String, ByVal strMnuID As String, ByVal strScrMVal As String, ByVal strLang As String) As String()
            FnReject(strKey, strMnuID, strScrMVal, "")
            Return {"-1", ""}
        End Function

        Private Function PendingEntry(ByVal strKey As String, ByVal strMnuID As String, ByVal strScrMVal As String) As DataTable
            Return objTxn.FuncGetTable(strKey, "UNAUTH", SelEntry & "WHERE MnuID = @MnuID AND ScrMVal = @ScrMVal", "@MnuID", strMnuID, "@ScrMVal", strScrMVal)
        End Function

        ''' <summary>"-1" when the statement changed a row, else "0".</summary>
        Friend Shared Function Execute(ByVal strKey As String, ByVal strSql As String, ByVal ParamArray ParamValues() As Object) As String()
            Using cmd = New DAComCon().FuncCommand(strKey, strSql, ParamValues)
                Return {If(cmd.ExecuteNonQuery() > 0, "-1", "0"), ""}
            End Using
        End Function

        Friend Shared Function ToXML(ByVal dt As DataTable) As String
            Dim ds As New DataSet("ROWS")
            ds.Tables.Add(dt)
            Return StrManip.WriteDS(ds, ds.DataSetName, False)
        End Function
    End Class
End Namespace
