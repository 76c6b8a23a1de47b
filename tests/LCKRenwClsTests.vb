Imports WELNONO.OM_Locker

''' <summary>The renewal or closure screen on approved account 001|LCK01|1, which expires 14-01-2027.</summary>
Public Class LCKRenwClsTests
    Inherits Front

    ''' <summary>
    ''' Each test starts from a new database with two menu rows and one account. The menus differ in
    ''' ID and in the final flag ('N' for LCKRNW, 'Y' for LCKRNWC). The tests below expect saves
    ''' under LCKRNW to apply at once and saves under LCKRNWC to wait in FRW_tUnAuth.
    ''' </summary>
    Public Sub New()
        NewDatabase()
        ' The account is approved, not sent to edit and not rejected. Its 12-month tenure runs
        ' from 15-01-2026 to 14-01-2027, one day short of a full year, and that expiry becomes the
        ' opening date of a renewal.
        Exec("INSERT INTO SYS_tMenu VALUES ('LCKRNW', 'Locker renewal', 'LCK01', 'N'), ('LCKRNWC', 'Locker renewal', 'LCK01', 'Y');" &
             "INSERT INTO LCK_tInstEnt (BrID, PrdID, AcctID, CusID, AcctName, OpeningDt, TennureMonths, ExpiryDt, AccStatus, AcctLevelAdd, Approve, SendToEdit, Reject) " &
             "VALUES ('001', 'LCK01', '1', 'C001', 'A Holder', '15-01-2026', '12', '14-01-2027', 'Open', 'N', 'Y', 'N', 'N')")
    End Sub

    ''' <summary>
    ''' A new screen object comes back on each call. Tests that need state carried between calls,
    ''' such as a load followed by an approve, hold one instance in a local variable instead.
    ''' </summary>
    Private Shared Function Screen() As OM_LCKRenwCls
        Return New OM_LCKRenwCls With {.ScrXmlSchema = ScreenFile("LCKRenwCls.xsd"), .ScrXmlCaption = ScreenFile("LCKRenwCls.caption.xml")}
    End Function

    ''' <summary>
    ''' Status, opening and expiry default to empty, so a plain call sends only the key. AcctID
    ''' defaults to "1", the seeded account. strPKID fills TBLCONTROLDEF.HDU_PK_ID, which the U and
    ''' H fetches use to pick a queued or history row. PrevExpDate is fixed at the seeded expiry
    ''' 14-01-2027.
    ''' </summary>
    Private Shared Function RenwRequest(ByVal strMnu As String, ByVal strOprtn As String, Optional ByVal strStatus As String = "", Optional ByVal strOpening As String = "", Optional ByVal strExpiry As String = "",
                                        Optional ByVal strAcctID As String = "1", Optional ByVal strPKID As String = "", Optional ByVal strUsr As String = "MAKER1") As String
        Return Request(strMnu, strOprtn, Detail(Row("LCK_tInstEnt", "BrID=001", "PrdID=LCK01", "AcctID=" & strAcctID, "CusID=C001", "AcctName=A Holder", "AccStatus=" & strStatus, "OpeningDt=" & strOpening, "ExpiryDt=" & strExpiry),
                                              Row("TBLCONTROL", "OprBrID=001", "BusnsDate=", "PrevExpDate=14-01-2027", "PrevStatus="), Row("TBLCONTROLDEF", "HDU_PK_ID=" & strPKID), Row("TBLOMTASK", "CTLID=")), strUsr)
    End Function

    ''' <summary>
    ''' Sends a valid renewal: opening 14-01-2027, the previous expiry, and expiry 13-01-2028, one
    ''' year less a day later. The save test shows that an expiry before the opening date, such as
    ''' 01-01-2027, is refused with V002.
    ''' </summary>
    Private Shared Function Renew(ByVal scr As OM_LCKRenwCls, ByVal strMnu As String) As String()
        Return scr.FnSetToDB(RenwRequest(strMnu, "MC", "Renewal", "14-01-2027", "13-01-2028"), "N")
    End Function

    ''' <summary>
    ''' Joins status, opening, expiry and SendToEdit with '|' using SQL || concatenation, so one
    ''' string comparison checks all four stored columns of account 1.
    ''' </summary>
    Private Shared Function Stored() As String
        Return Exec("SELECT AccStatus || '|' || OpeningDt || '|' || ExpiryDt || '|' || SendToEdit FROM LCK_tInstEnt WHERE AcctID = '1'")
    End Function

    <Fact>
    Public Sub InitPageFillsProductBranchAndTask()
        ' BusnsDate is sent empty but is expected back as 15-01-2026. With status Renewal the task
        ' row is TSK_Renew.
        Dim ret() As String = Screen().FnInitPage(RenwRequest("LCKRNW", "M", "Renewal"))
        Assert.Equal({"LCK01", "001", "001", "15-01-2026"}, {Value(ret(1), "LCK_tInstEnt", "PrdID"), Value(ret(1), "LCK_tInstEnt", "BrID"), Value(ret(1), "TBLCONTROL", "OprBrID"), Value(ret(1), "TBLCONTROL", "BusnsDate")})
        Assert.Equal("TSK_Renew", Entity(ret(1), "evTASKNAME"))
    End Sub

    <Fact>
    Public Sub ModifyLoadsTheAccountWithItsNames()
        ' No status is sent, so the loaded row carries the stored status Open. For it the task
        ' expected is TSK_Renew_DSB rather than TSK_Renew, and PrevExpDate is expected to equal
        ' the stored expiry.
        Dim ret() As String = Screen().FnFetchFrmDB(RenwRequest("LCKRNW", "M"))
        Assert.Equal("-1", ret(0))
        Assert.Equal({"14-01-2027", "14-01-2027"}, {Value(ret(1), "LCK_tInstEnt", "ExpiryDt"), Value(ret(1), "TBLCONTROL", "PrevExpDate")})
        Assert.Equal({"Main Branch", "Small Locker"}, {Value(ret(1), "LCK_tInstEnt", "DBrID"), Value(ret(1), "LCK_tInstEnt", "DPrdID")})
        Assert.Equal("TSK_Renew_DSB", Entity(ret(1), "evTASKNAME"))
    End Sub

    <Fact>
    Public Sub UnknownAccountOrWrongFieldIsRefused()
        ' Account 7 was never inserted, so it fails with V017, while an empty account ID fails
        ' with V002. Both return "0" in the first slot.
        Dim ret() As String = Screen().FnFetchFrmDB(RenwRequest("LCKRNW", "M", strAcctID:="7"))
        Assert.Equal({"0", "V017"}, {ret(0), Codes(ret(1))})
        ret = Screen().FnFetchFrmDB(RenwRequest("LCKRNW", "M", strAcctID:=""))
        Assert.Equal({"0", "V002"}, {ret(0), Codes(ret(1))})
    End Sub

    <Fact>
    Public Sub SaveWithoutCheckerRenewsTheAccount()
        ' Expiry 01-01-2027 falls before opening 14-01-2027, so the save is refused. The following
        ' Stored check still sees the renewed values only, which shows nothing was written here.
        Dim ret() As String = Screen().FnSetToDB(RenwRequest("LCKRNW", "MC", "Renewal", "14-01-2027", "01-01-2027"), "N")
        Assert.Equal({"0", "V002"}, {ret(0), Codes(ret(1))})
        ' A valid date pair on an account that does not exist gets E001, not the V017 that the
        ' fetch gives.
        ret = Screen().FnSetToDB(RenwRequest("LCKRNW", "MC", "Renewal", "14-01-2027", "13-01-2028", strAcctID:="7"), "N")
        Assert.Equal({"0", "E001"}, {ret(0), Codes(ret(1))})
        ret = Renew(Screen(), "LCKRNW")
        Assert.Equal({"-1", "P001"}, {ret(0), Codes(ret(1))})
        ' Without a checker the dates and status change in place and SendToEdit stays N.
        Assert.Equal("Renewal|14-01-2027|13-01-2028|N", Stored())
        Assert.Equal("MAKER1", Entity(Screen().FnFetchFrmDB(RenwRequest("LCKRNW", "M"))(1), "evModifiedBy"))
    End Sub

    <Fact>
    Public Sub SaveWithCheckerQueuesTheChangeAfterTheParentsEntry()
        Dim scr As OM_LCKRenwCls = Screen()
        ' Setting a parent menu and parent XML makes the save queue a parent entry as well, ahead
        ' of this screen's own entry.
        scr.ParentMnuId = "LCKACC"
        scr.ParentXML = "<PARENT />"
        Assert.Equal("P001", Codes(Renew(scr, "LCKRNWC")(1)))
        ' The stored account keeps its old status and dates; only SendToEdit turns to Y while the
        ' change waits.
        Assert.Equal("Open|15-01-2026|14-01-2027|Y", Stored())
        ' ScrMVal is branch, product and account joined by '|'. Ordering by HDU_PK_ID shows that
        ' the parent row LCKACC was inserted first.
        Assert.Equal("LCKACC,LCKRNWC", Exec("SELECT GROUP_CONCAT(MnuID) FROM (SELECT MnuID FROM FRW_tUnAuth WHERE ScrMVal = '001|LCK01|1' ORDER BY HDU_PK_ID)"))
        ' A modify fetch on the checker menu shows the queued expiry, not the stored 14-01-2027.
        Assert.Equal("13-01-2028", Value(Screen().FnFetchFrmDB(RenwRequest("LCKRNWC", "M"))(1), "LCK_tInstEnt", "ExpiryDt"))
        ' Moving every queued row to branch 002 makes the entry belong to another branch. A fetch
        ' from branch 001 then gets P009 instead of the pending data.
        Exec("UPDATE FRW_tUnAuth SET BrID = '002'")
        Assert.Equal("P009", Codes(Screen().FnFetchFrmDB(RenwRequest("LCKRNWC", "M"))(1)))
    End Sub

    <Fact>
    Public Sub CheckerApprovesTheRenewalWithHistory()
        Renew(Screen(), "LCKRNWC")
        Dim scr As OM_LCKRenwCls = Screen()
        ' The load is by queue key alone: the account ID is empty and HDU_PK_ID is the queued row.
        ' The reply still names MAKER1 as modifier.
        Dim ret() As String = scr.FnFetchFrmDB(RenwRequest("LCKRNWC", "U", strAcctID:="", strPKID:=Exec("SELECT HDU_PK_ID FROM FRW_tUnAuth"), strUsr:="CHECKER1"))
        Assert.Equal({"Renewal", "13-01-2028", "TSK_Renew", "MAKER1"}, {Value(ret(1), "LCK_tInstEnt", "AccStatus"), Value(ret(1), "LCK_tInstEnt", "ExpiryDt"), Entity(ret(1), "evTASKNAME"), Entity(ret(1), "evModifiedBy")})
        ' The approve request carries no HDU_PK_ID and goes through the same object that did the U
        ' load.
        Assert.Equal("P003", Codes(scr.FnSetToDB(RenwRequest("LCKRNWC", "A", strUsr:="CHECKER1"), "N")(1)))
        Assert.Equal("Renewal|14-01-2027|13-01-2028|N", Stored())
        ' Approval writes the queued values into the account, records CHECKER1 as approver, adds
        ' one history row and empties the queue.
        Assert.Equal("CHECKER1|1|0", Exec("SELECT LstApprvdBy || '|' || (SELECT COUNT(*) FROM LCK_tInstEnt_H) || '|' || (SELECT COUNT(*) FROM FRW_tUnAuth) FROM LCK_tInstEnt"))
        ' With the queue empty, a second approve gets P014 and "0".
        ret = scr.FnSetToDB(RenwRequest("LCKRNWC", "A", strUsr:="CHECKER1"), "N")
        Assert.Equal({"0", "P014"}, {ret(0), Codes(ret(1))})
    End Sub

    <Fact>
    Public Sub RejectRemovesTheEntryAndMarksTheAccount()
        ' Rejecting when nothing is queued returns "0" and leaves the Reject flag at N.
        Assert.Equal("0", Screen().FnSetToDB(RenwRequest("LCKRNWC", "R", strUsr:="CHECKER1"), "N")(0))
        Assert.Equal("N", Exec("SELECT Reject FROM LCK_tInstEnt"))
        Renew(Screen(), "LCKRNWC")
        Assert.Equal("P004", Codes(Screen().FnSetToDB(RenwRequest("LCKRNWC", "R", strUsr:="CHECKER1"), "N")(1)))
        ' After a real reject, the flag turns Y, the expiry stays 14-01-2027 and the queued row is
        ' removed.
        Assert.Equal("Y|14-01-2027|0", Exec("SELECT Reject || '|' || ExpiryDt || '|' || (SELECT COUNT(*) FROM FRW_tUnAuth) FROM LCK_tInstEnt"))
    End Sub

    <Fact>
    Public Sub ViewAndHistory()
        Renew(Screen(), "LCKRNWC")
        Screen().FnSetToDB(RenwRequest("LCKRNWC", "A", strUsr:="CHECKER1"), "N")
        Dim scr As OM_LCKRenwCls = Screen()
        Dim ret() As String = scr.FnFetchFrmDB(RenwRequest("LCKRNW", "V"))
        Assert.Equal({"13-01-2028", "Main Branch"}, {Value(ret(1), "LCK_tInstEnt", "ExpiryDt"), Value(ret(1), "LCK_tInstEnt", "DBrID")})
        ' H looks up a history row by HDU_PK_ID. Here it is the single row written by the
        ' approval.
        ret = scr.FnFetchFrmDB(RenwRequest("LCKRNW", "H", strPKID:=Exec("SELECT HDU_PK_ID FROM LCK_tInstEnt_H")))
        Assert.Equal({"-1", "Renewal"}, {ret(0), Value(ret(1), "LCK_tInstEnt", "AccStatus")})
        ' A view of an unknown account gets P019 and echoes the requested AcctID 7 back in the
        ' reply.
        ret = scr.FnFetchFrmDB(RenwRequest("LCKRNW", "V", strAcctID:="7"))
        Assert.Equal({"0", "P019", "7"}, {ret(0), Codes(ret(1)), Value(ret(1), "LCK_tInstEnt", "AcctID")})
        ' An unknown history key also gets P019, and the reply keeps the request's AcctID 1.
        ret = scr.FnFetchFrmDB(RenwRequest("LCKRNW", "H", strPKID:="99"))
        Assert.Equal({"0", "P019", "1"}, {ret(0), Codes(ret(1)), Value(ret(1), "LCK_tInstEnt", "AcctID")})
    End Sub

    <Fact>
    Public Sub DeleteWithdrawsAPendingRenewal()
        ' With no pending renewal, a delete is refused with V099.
        Dim ret() As String = Screen().FnDeleteFrmDB(RenwRequest("LCKRNWC", "D"))
        Assert.Equal({"0", "V099"}, {ret(0), Codes(ret(1))})
        Renew(Screen(), "LCKRNWC")
        ' Deleting the pending renewal drops the queue entry and resets SendToEdit to N. Status
        ' and dates stay as seeded.
        Assert.Equal("P002", Codes(Screen().FnDeleteFrmDB(RenwRequest("LCKRNWC", "D"))(1)))
        Assert.Equal("Open|15-01-2026|14-01-2027|N|0", Exec("SELECT AccStatus || '|' || OpeningDt || '|' || ExpiryDt || '|' || SendToEdit || '|' || (SELECT COUNT(*) FROM FRW_tUnAuth) FROM LCK_tInstEnt"))
    End Sub

    <Fact>
    Public Sub ListItems()
        ' The Branch list is asked for with an ordinary modify request as context.
        Assert.Contains("<BrName>Main Branch</BrName>", Screen().FnRtnListItem("Branch", RenwRequest("LCKRNW", "M")))
    End Sub
End Class
