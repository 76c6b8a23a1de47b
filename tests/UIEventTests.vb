Imports WELNONO.OM_Locker

''' <summary>What reads and answers the screen alone: opening, UI events and task rows.</summary>
Public Class UIEventTests
    Inherits Front

    Private Shared Function TypeScreen() As OM_LckTypeEnt
        Return New OM_LckTypeEnt With {.ScrXmlSchema = ScreenFile("LckTypeEnt.xsd"), .ScrXmlCaption = ScreenFile("LckTypeEnt.caption.xml")}
    End Function

    ''' <summary>
    ''' Only the user's branch "007" is given, as strBr. BrID and OprBrID are absent or empty, so
    ''' any branch in the reply must come from that argument.
    ''' </summary>
    Private Shared Function TypeRequest(ByVal strSecAmtChk As String) As String
        Return Request("LCKTYP", "N", Detail(Row("LCK_tTypeEnt", "LckTypeID=", "SecAmtChk=" & strSecAmtChk, "SecPercentLBound=10", "SecPercentUBound=20"), Row("TBLCONTROL", "OprBrID="), Row("TBLCONTROLDEF", "HDU_PK_ID=")), strBr:="007")
    End Function

    <Fact>
    Public Sub InitPageSetsOperatorBranch()
        ' Both branch fields come back as 007 even though neither row carried it.
        Dim ret() As String = TypeScreen().FnInitPage(TypeRequest("N"), False)
        Assert.Equal("-1", ret(0))
        Assert.Equal("007", Value(ret(1), "LCK_tTypeEnt", "BrID"))
        Assert.Equal("007", Value(ret(1), "TBLCONTROL", "OprBrID"))
    End Sub

    <Fact>
    Public Sub SecAmtChkEnablesOrClearsBounds()
        Dim scr As OM_LckTypeEnt = TypeScreen()
        ' With the check flag N, the task row is TSK_DSB and both bounds are reset to 0,
        ' discarding the 10 and 20 sent.
        Dim ret() As String = scr.FnCallFrmUIEvent(TypeRequest("N"), "SecAmtChk", "CheckedChanged")
        Assert.Equal("TSK_DSB", Entity(ret(1), "evTASKNAME"))
        Assert.Equal("0", Value(ret(1), "LCK_tTypeEnt", "SecPercentLBound"))
        Assert.Equal("0", Value(ret(1), "LCK_tTypeEnt", "SecPercentUBound"))
        ' With Y, the task row is TSK_ENB and the sent upper bound 20 is kept.
        ret = scr.FnCallFrmUIEvent(TypeRequest("Y"), "SecAmtChk", "CheckedChanged")
        Assert.Equal("TSK_ENB", Entity(ret(1), "evTASKNAME"))
        Assert.Equal("20", Value(ret(1), "LCK_tTypeEnt", "SecPercentUBound"))
    End Sub

    ''' <summary>
    ''' The expiry 20-02-2026 differs from PrevExpDate 14-01-2027, so each date move is visible in
    ''' the reply.
    ''' </summary>
    Private Shared Function RenewalRequest(ByVal strStatus As String) As String
        Return Request("LCKRNW", "M", Detail(Row("LCK_tInstEnt", "BrID=001", "PrdID=LCK01", "AcctID=5", "AcctName=A Holder", "AccStatus=" & strStatus, "OpeningDt=15-01-2026", "ExpiryDt=20-02-2026"),
                                             Row("TBLCONTROL", "PrevExpDate=14-01-2027", "PrevStatus=", "BusnsDate="), Row("TBLCONTROLDEF", "HDU_PK_ID=")))
    End Function

    <Fact>
    Public Sub RenewalStartsAtPreviousExpiryAndClosureSwapsDates()
        Dim scr As New OM_LCKRenwCls With {.ScrXmlSchema = ScreenFile("LCKRenwCls.xsd"), .ScrXmlCaption = ScreenFile("LCKRenwCls.caption.xml")}
        ' Choosing Renewal moves PrevExpDate 14-01-2027 into OpeningDt, clears ExpiryDt and fills
        ' the business date.
        Dim ret() As String = scr.FnCallFrmUIEvent(RenewalRequest("Renewal"), "CBOAccStatus", "SelectedIndexChanged")
        Assert.Equal("TSK_Renew", Entity(ret(1), "evTASKNAME"))
        Assert.Equal("14-01-2027", Value(ret(1), "LCK_tInstEnt", "OpeningDt"))
        Assert.Equal("", Value(ret(1), "LCK_tInstEnt", "ExpiryDt"))
        Assert.Equal("15-01-2026", Value(ret(1), "TBLCONTROL", "BusnsDate"))

        ' Choosing Closure swaps the two dates: ExpiryDt becomes 14-01-2027 and PrevExpDate
        ' becomes 20-02-2026.
        ret = scr.FnCallFrmUIEvent(RenewalRequest("Closure"), "CBOAccStatus", "SelectedIndexChanged")
        Assert.Equal("TSK_Renew_DSB", Entity(ret(1), "evTASKNAME"))
        Assert.Equal("14-01-2027", Value(ret(1), "LCK_tInstEnt", "ExpiryDt"))
        Assert.Equal("20-02-2026", Value(ret(1), "TBLCONTROL", "PrevExpDate"))

        ' Renewal, Closure and Renewal again, each on the screen the last event answered.
        ret = scr.FnCallFrmUIEvent(RenewalRequest("Renewal"), "CBOAccStatus", "SelectedIndexChanged")
        ' After Renewal the reply holds ExpiryDt "" and PrevExpDate 14-01-2027, and the Closure
        ' swap then leaves 14-01-2027 in both. The following Renewal again starts at 14-01-2027
        ' with an empty expiry.
        ret = scr.FnCallFrmUIEvent(ret(1).Replace(">Renewal<", ">Closure<"), "CBOAccStatus", "SelectedIndexChanged")
        Assert.Equal({"14-01-2027", "14-01-2027"}, {Value(ret(1), "LCK_tInstEnt", "ExpiryDt"), Value(ret(1), "TBLCONTROL", "PrevExpDate")})
        ret = scr.FnCallFrmUIEvent(ret(1).Replace(">Closure<", ">Renewal<"), "CBOAccStatus", "SelectedIndexChanged")
        Assert.Equal({"14-01-2027", ""}, {Value(ret(1), "LCK_tInstEnt", "OpeningDt"), Value(ret(1), "LCK_tInstEnt", "ExpiryDt")})

        ' A click on btnHidden with status Closure succeeds and leaves the expiry at 20-02-2026,
        ' with no swap.
        ret = scr.FnCallFrmUIEvent(RenewalRequest("Closure"), "btnHidden", "Click")
        Assert.Equal("-1", ret(0))
        Assert.Equal("20-02-2026", Value(ret(1), "LCK_tInstEnt", "ExpiryDt"))
    End Sub

    <Fact>
    Public Sub TaskGroupWritesOneRow()
        Dim scr As New OM_LCKRenwCls
        ' An empty DETAIL read with the screen schema gives a DataSet that already has a TBLOMTASK
        ' table with no rows.
        Dim ds As DataSet = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS("<DETAIL />", ScreenFile("LCKRenwCls.xsd"))
        ' IsNewDataRow True makes the call add a row, and the assertions below expect exactly one.
        scr.FnTaskGroup(ds, "txtExpiryDt", "Y"c, "Y"c, "N"c, FocusToCtlID:="txtOpeningDt", IsNewDataRow:=True)
        Dim row As DataRow = ds.Tables("TBLOMTASK").Rows(0)
        Assert.Equal(1, ds.Tables("TBLOMTASK").Rows.Count)
        ' Columns in order: control ID, the three flags, two empty columns, then the focus
        ' control.
        Assert.Equal({"txtExpiryDt", "Y", "Y", "N", "", "", "txtOpeningDt"}, row.ItemArray.Select(Function(v) CStr(v)).ToArray())
    End Sub

    <Fact>
    Public Sub UIEventReturnsTheScreen()
        Dim scr As New OM_LckOperations With {.ScrXmlSchema = ScreenFile("LckOperations.xsd"), .ScrXmlCaption = ScreenFile("LckOperations.caption.xml")}
        ' A TextChanged on the account field returns the screen with the visitor name kept and no
        ' operation ID assigned.
        Dim ret() As String = scr.FnCallFrmUIEvent(Request("LCKOPR", "N", Detail(Row("LCK_tOperations", "AcctID=5", "VisitorName=A Holder"))), "TXTAcctID", "TextChanged")
        Assert.Equal("-1", ret(0))
        Assert.Equal("A Holder", Value(ret(1), "LCK_tOperations", "VisitorName"))
        Assert.Equal("", Value(ret(1), "LCK_tOperations", "LckOprId"))
    End Sub
End Class
