Imports WELNONO.OM_Locker

''' <summary>The locker operations screen against a new database.</summary>
Public Class LckOperationsTests
    Inherits Front

    ''' <summary>
    ''' Each test gets an empty new database; this class seeds no rows of its own.
    ''' </summary>
    Public Sub New()
        NewDatabase()
    End Sub

    ''' <summary>
    ''' A new screen object comes back on each call. Tests that need N and NC on the same object
    ''' keep one in a local variable.
    ''' </summary>
    Private Shared Function Screen() As OM_LckOperations
        Return New OM_LckOperations With {.ScrXmlSchema = ScreenFile("LckOperations.xsd"), .ScrXmlCaption = ScreenFile("LckOperations.caption.xml")}
    End Function

    ''' <summary>
    ''' The operation ID is the only required field besides menu and operation. AcctID defaults to
    ''' "5", and date and times are fixed. ScrMVal in the queue therefore reads '001|LCK01|5|' plus
    ''' the operation ID.
    ''' </summary>
    Private Shared Function OprRequest(ByVal strMnu As String, ByVal strOprtn As String, ByVal strOprID As String, Optional ByVal strVisitor As String = "A Holder", Optional ByVal strPKID As String = "", Optional ByVal strUsr As String = "MAKER1", Optional ByVal strAcctID As String = "5") As String
        Return Request(strMnu, strOprtn, Detail(Row("LCK_tOperations", "BrID=001", "PrdID=LCK01", "AcctID=" & strAcctID, "DAcctID=A Holder", "LckOprId=" & strOprID, "OprDate=15-01-2026", "VisitorName=" & strVisitor, "InTime=10:00", "OutTime=10:30", "Remarks="),
                                              Row("TBLCONTROL", "OprBrID=001", "BusnsDate="), Row("TBLCONTROLDEF", "HDU_PK_ID=" & strPKID), Row("TBLOMTASK", "CTLID=")), strUsr)
    End Function

    ''' <summary>N then NC on one screen; answers NC's reply.</summary>
    Private Shared Function Create(ByVal scr As OM_LckOperations, ByVal strMnu As String) As String()
        ' The ID comes from the N reply's LckOprId, so the first create in a fresh database gets
        ' 1. Stored relies on that.
        Dim strID As String = Value(scr.FnFetchFrmDB(OprRequest(strMnu, "N", ""))(1), "LCK_tOperations", "LckOprId")
        Return scr.FnSetToDB(OprRequest(strMnu, "NC", strID), "N")
    End Function

    ''' <summary>
    ''' strColumns is pasted into the SQL as is, so a caller can pass joined columns or subqueries.
    ''' The filter fixes LckOprId to '1', the ID the first create receives.
    ''' </summary>
    Private Shared Function Stored(ByVal strColumns As String) As String
        Return Exec("SELECT " & strColumns & " FROM LCK_tOperations WHERE LckOprId = '1'")
    End Function

    <Fact>
    Public Sub InitPageFillsProductAndBranches()
        ' Every field is sent empty, yet product, branch, operating branch and business date are
        ' expected back filled.
        Dim ret() As String = Screen().FnInitPage(Request("LCKOPR", "N", Detail(Row("LCK_tOperations", "BrID=", "PrdID=", "AcctID=", "DAcctID=", "LckOprId="), Row("TBLCONTROL", "OprBrID=", "BusnsDate="), Row("TBLCONTROLDEF", "HDU_PK_ID="))))
        Assert.Equal("-1", ret(0))
        Assert.Equal("LCK01", Value(ret(1), "LCK_tOperations", "PrdID"))
        Assert.Equal("001", Value(ret(1), "LCK_tOperations", "BrID"))
        Assert.Equal("001", Value(ret(1), "TBLCONTROL", "OprBrID"))
        Assert.Equal("15-01-2026", Value(ret(1), "TBLCONTROL", "BusnsDate"))
    End Sub

    <Fact>
    Public Sub CreateWithoutCheckerIsApprovedWithHistory()
        Dim ret() As String = Create(Screen(), "LCKOPR")
        Assert.Equal("-1", ret(0))
        Assert.Equal("P020", Codes(ret(1)))
        ' A save without a checker is approved at once: Approve is Y and one history row exists.
        Assert.Equal("Y|A Holder|1", Stored("Approve || '|' || VisitorName || '|' || (SELECT COUNT(*) FROM LCK_tOperations_H)"))
    End Sub

    <Fact>
    Public Sub CreateWithCheckerQueuesTheParentEntryFirst()
        Dim scr As OM_LckOperations = Screen()
        scr.ParentMnuId = "LCKACC"
        scr.ParentXML = "<PARENT />"
        Dim ret() As String = Create(scr, "LCKOPRC")
        Assert.Equal("P006", Codes(ret(1)))
        Assert.Equal("N", Stored("Approve"))
        ' The queue key adds the operation ID to branch, product and account. Ordering by
        ' HDU_PK_ID shows the parent LCKACC entry before this screen's entry.
        Assert.Equal("LCKACC,LCKOPRC", Exec("SELECT GROUP_CONCAT(MnuID) FROM (SELECT MnuID FROM FRW_tUnAuth WHERE ScrMVal = '001|LCK01|5|1' ORDER BY HDU_PK_ID)"))
    End Sub

    <Fact>
    Public Sub IdTakenMeanwhileGivesANewOne()
        Dim scrA As OM_LckOperations = Screen(), scrB As OM_LckOperations = Screen()
        ' Both screens are offered ID 1, because an N fetch alone does not take the number.
        Assert.Equal("1", Value(scrA.FnFetchFrmDB(OprRequest("LCKOPR", "N", ""))(1), "LCK_tOperations", "LckOprId"))
        Assert.Equal("1", Value(scrB.FnFetchFrmDB(OprRequest("LCKOPR", "N", ""))(1), "LCK_tOperations", "LckOprId"))
        scrA.FnSetToDB(OprRequest("LCKOPR", "NC", "1"), "N")
        ' B saves after A has taken 1. The reply has P010 next to P020, and the operation is
        ' stored under ID 2 with B's visitor name.
        Dim ret() As String = scrB.FnSetToDB(OprRequest("LCKOPR", "NC", "1", "B Holder"), "N")
        Assert.Equal("P010,P020", Codes(ret(1)))
        Assert.Equal("B Holder", Exec("SELECT VisitorName FROM LCK_tOperations WHERE LckOprId = '2'"))
    End Sub

    <Fact>
    Public Sub MissingAccountIsRefused()
        Dim ret() As String = Screen().FnFetchFrmDB(OprRequest("LCKOPR", "N", "", strAcctID:=""))
        Assert.Equal("0", ret(0))
        ' The error message names the offending field in its CTRL attribute, here AcctID.
        Assert.Equal("AcctID", XElement.Parse(ret(1)).Element("ERRMSG").Element("MSG").Attribute("CTRL").Value)
    End Sub

    <Fact>
    Public Sub DraftIsSavedLoadedReplacedAndCreated()
        Dim scr As OM_LckOperations = Screen()
        ' NF saves a draft into FRW_tDraft, not into LCK_tOperations. The draft row's HDU_PK_ID is
        ' then the key for G, GF and GC.
        Assert.Equal("P005", Codes(scr.FnSetToDB(OprRequest("LCKOPR", "NF", "1", "Draft One"), "N")(1)))
        Dim strPKID As String = Exec("SELECT HDU_PK_ID FROM FRW_tDraft")
        Assert.Equal("Draft One", Value(scr.FnFetchFrmDB(OprRequest("LCKOPR", "G", "", "", strPKID))(1), "LCK_tOperations", "VisitorName"))
        ' GF overwrites the same draft, still giving P005.
        Assert.Equal("P005", Codes(scr.FnSetToDB(OprRequest("LCKOPR", "GF", "1", "Draft Two", strPKID), "N")(1)))
        Assert.Equal("P020", Codes(scr.FnSetToDB(OprRequest("LCKOPR", "GC", "1", "Draft Two", strPKID), "N")(1)))
        ' GC creates the operation from the draft data and removes the draft, leaving the count at
        ' 0.
        Assert.Equal("Draft Two|0", Stored("VisitorName || '|' || (SELECT COUNT(*) FROM FRW_tDraft)"))
    End Sub

    <Fact>
    Public Sub ModifyWithoutCheckerChangesTheOperation()
        Dim scr As OM_LckOperations = Screen()
        Create(scr, "LCKOPR")
        Assert.Equal("A Holder", Value(scr.FnFetchFrmDB(OprRequest("LCKOPR", "M", "1", ""))(1), "LCK_tOperations", "VisitorName"))
        ' MC on the non-checker menu changes the row directly. It stays approved and records
        ' MAKER1 in LstModBy.
        Assert.Equal("P001", Codes(scr.FnSetToDB(OprRequest("LCKOPR", "MC", "1", "C Holder"), "N")(1)))
        Assert.Equal("C Holder|Y|MAKER1", Stored("VisitorName || '|' || Approve || '|' || LstModBy"))
        ' Modifying operation 7, which does not exist, gives E001 with "0".
        Dim ret() As String = scr.FnSetToDB(OprRequest("LCKOPR", "MC", "7", "C Holder"), "N")
        Assert.Equal({"0", "E001"}, {ret(0), Codes(ret(1))})
    End Sub

    <Fact>
    Public Sub ModifyWithCheckerIsQueued()
        Dim scr As OM_LckOperations = Screen()
        ' The operation is created through LCKOPR, so it is approved and not queued; only the
        ' later modify goes through the checker menu.
        Create(scr, "LCKOPR")
        Assert.Equal("P001", Codes(scr.FnSetToDB(OprRequest("LCKOPRC", "MC", "1", "C Holder"), "N")(1)))
        ' While the change waits, the stored visitor stays A Holder and SendToEdit turns Y. The
        ' following fetch shows the queued value.
        Assert.Equal("A Holder|Y", Stored("VisitorName || '|' || SendToEdit"))
        Assert.Equal("C Holder", Value(scr.FnFetchFrmDB(OprRequest("LCKOPRC", "M", "1", ""))(1), "LCK_tOperations", "VisitorName"))
    End Sub

    <Fact>
    Public Sub CheckerApprovesOrRejectsTheQueuedOperation()
        Dim scr As OM_LckOperations = Screen()
        Create(scr, "LCKOPRC")
        ' The U fetch is keyed only by the queue row's HDU_PK_ID and sent as CHECKER1.
        Dim ret() As String = scr.FnFetchFrmDB(OprRequest("LCKOPRC", "U", "", "", Exec("SELECT HDU_PK_ID FROM FRW_tUnAuth"), "CHECKER1"))
        Assert.Equal("A Holder", Value(ret(1), "LCK_tOperations", "VisitorName"))
        ' This approve is sent as MAKER1, the user who created the entry, and is refused with
        ' P007.
        ret = scr.FnSetToDB(OprRequest("LCKOPRC", "A", "1"), "N")
        Assert.Equal({"0", "P007"}, {ret(0), Codes(ret(1))})
        ' The same approve from CHECKER1 succeeds. It leaves one history row and an empty queue.
        Assert.Equal("P003", Codes(scr.FnSetToDB(OprRequest("LCKOPRC", "A", "1", strUsr:="CHECKER1"), "N")(1)))
        Assert.Equal("Y|CHECKER1|1|0", Stored("Approve || '|' || LstApprvdBy || '|' || (SELECT COUNT(*) FROM LCK_tOperations_H) || '|' || (SELECT COUNT(*) FROM FRW_tUnAuth)"))

        scr.FnSetToDB(OprRequest("LCKOPRC", "MC", "1", "C Holder"), "N")
        ' A queued modify that is rejected leaves the visitor at A Holder, sets Reject to Y and
        ' removes the queue row.
        Assert.Equal("P004", Codes(scr.FnSetToDB(OprRequest("LCKOPRC", "R", "1", strUsr:="CHECKER1"), "N")(1)))
        Assert.Equal("A Holder|Y|0", Stored("VisitorName || '|' || Reject || '|' || (SELECT COUNT(*) FROM FRW_tUnAuth)"))
        ' With nothing left in the queue, a second reject gets E001.
        ret = scr.FnSetToDB(OprRequest("LCKOPRC", "R", "1", strUsr:="CHECKER1"), "N")
        Assert.Equal({"0", "E001"}, {ret(0), Codes(ret(1))})
    End Sub

    <Fact>
    Public Sub ViewShowsTheOperationAndHistoryItsRow()
        Dim scr As OM_LckOperations = Screen()
        Create(scr, "LCKOPR")
        Assert.Equal("A Holder", Value(scr.FnFetchFrmDB(OprRequest("LCKOPR", "V", "1", ""))(1), "LCK_tOperations", "VisitorName"))
        ' HDU_PK_ID of the single history row, written when the operation was created, selects it
        ' for H.
        Dim ret() As String = scr.FnFetchFrmDB(OprRequest("LCKOPR", "H", "1", "", Exec("SELECT HDU_PK_ID FROM LCK_tOperations_H")))
        Assert.Equal("-1", ret(0))
        Assert.Equal("A Holder", Value(ret(1), "LCK_tOperations", "VisitorName"))
        ' Viewing an operation that does not exist gets P019.
        Assert.Equal("P019", Codes(scr.FnFetchFrmDB(OprRequest("LCKOPR", "V", "7", ""))(1)))
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheOperation()
        Dim scr As OM_LckOperations = Screen()
        Create(scr, "LCKOPR")
        Assert.Equal("P002", Codes(scr.FnDeleteFrmDB(OprRequest("LCKOPR", "D", "1"))(1)))
        Assert.Equal("0", Exec("SELECT COUNT(*) FROM LCK_tOperations"))
        ' After the delete nothing remains, so a second delete gets V099.
        Dim ret() As String = scr.FnDeleteFrmDB(OprRequest("LCKOPR", "D", "1"))
        Assert.Equal({"0", "V099"}, {ret(0), Codes(ret(1))})
    End Sub

    <Fact>
    Public Sub ListItemsAndTheOperationIds()
        Dim scr As OM_LckOperations = Screen()
        Assert.Contains("<BrName>City Branch</BrName>", scr.FnRtnListItem("Branch", OprRequest("LCKOPR", "N", "")))
        ' Generate only reads the next ID: it returns 1 both before and after the call below. Set
        ' returns 1, and only after it does Generate move on to 2. The key is the user and menu
        ' IDs joined, as passed here.
        Assert.Equal("1", scr.FnGenerateLOprID("MAKER1LCKOPR", "LOpr"))
        Assert.Equal("1", scr.FnSetLOprID("MAKER1LCKOPR", "LOpr"))
        Assert.Equal("2", scr.FnGenerateLOprID("MAKER1LCKOPR", "LOpr"))
    End Sub
End Class
