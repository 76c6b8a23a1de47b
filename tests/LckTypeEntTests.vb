Imports WELNONO.OM_Locker

''' <summary>The locker types screen against a new database, one OM object per screen as a front end keeps it.</summary>
Public Class LckTypeEntTests
    Inherits Front

    ''' <summary>
    ''' Each test gets an empty new database; types are created through the screen itself.
    ''' </summary>
    Public Sub New()
        NewDatabase()
    End Sub

    Private Shared Function Screen() As OM_LckTypeEnt
        Return New OM_LckTypeEnt With {.ScrXmlSchema = ScreenFile("LckTypeEnt.xsd"), .ScrXmlCaption = ScreenFile("LckTypeEnt.caption.xml")}
    End Function

    ''' <summary>
    ''' The lower bound is always 10 and the upper bound defaults to 20. strBr goes into the row,
    ''' into TBLCONTROL.OprBrID and to Request as the user's branch. The security check flag
    ''' defaults to Y.
    ''' </summary>
    Private Shared Function TypeRequest(ByVal strMnu As String, ByVal strOprtn As String, ByVal strID As String, Optional ByVal strUBound As String = "20", Optional ByVal strPKID As String = "", Optional ByVal strUsr As String = "MAKER1", Optional ByVal strBr As String = "001", Optional ByVal strSecAmtChk As String = "Y") As String
        Return Request(strMnu, strOprtn, Detail(Row("LCK_tTypeEnt", "LckTypeID=" & strID, "LckTypeDesc=Small", "BrID=" & strBr, "SecAmtChk=" & strSecAmtChk, "SecPercentLBound=10", "SecPercentUBound=" & strUBound),
                                              Row("TBLCONTROL", "OprBrID=" & strBr), Row("TBLCONTROLDEF", "HDU_PK_ID=" & strPKID), Row("TBLOMTASK", "CTLID=")), strUsr, strBr)
    End Function

    ''' <summary>A fetch (N, M, U, V, H, G) as the screen sends it: the key and nothing entered.</summary>
    Private Shared Function KeyRequest(ByVal strMnu As String, ByVal strOprtn As String, ByVal strID As String, Optional ByVal strPKID As String = "", Optional ByVal strUsr As String = "MAKER1", Optional ByVal strBr As String = "001") As String
        ' Blanks the upper bound and the security check flag. The lower bound still goes out as 10
        ' because TypeRequest fixes it.
        Return TypeRequest(strMnu, strOprtn, strID, "", strPKID, strUsr, strBr, "")
    End Function

    ''' <summary>N then NC by the maker; answers NC's reply.</summary>
    Private Shared Function Create(ByVal strMnu As String, Optional ByVal strUBound As String = "20") As String
        ' Uses a screen of its own, so the caller's screen object holds no state from this create.
        ' Only the reply XML (element 1) is returned, not the status in element 0.
        Dim scr As OM_LckTypeEnt = Screen()
        Dim strID As String = Value(scr.FnFetchFrmDB(TypeRequest(strMnu, "N", ""))(1), "LCK_tTypeEnt", "LckTypeID")
        Return scr.FnSetToDB(TypeRequest(strMnu, "NC", strID, strUBound), "N")(1)
    End Function

    <Fact>
    Public Sub CreateWithoutCheckerIsApproved()
        Dim scr As OM_LckTypeEnt = Screen()
        Assert.Equal("1", Value(scr.FnFetchFrmDB(KeyRequest("LCKTYP", "N", ""))(1), "LCK_tTypeEnt", "LckTypeID"))
        Dim ret() As String = scr.FnSetToDB(TypeRequest("LCKTYP", "NC", "1"), "N")
        Assert.Equal("-1", ret(0))
        Assert.Equal("P020", Codes(ret(1)))
        ' A save without a checker is approved at once, and LstApprvdBy holds "Auto" rather than a
        ' user.
        Assert.Equal("Y|N|Auto", Exec("SELECT Approve || '|' || SendToEdit || '|' || LstApprvdBy FROM LCK_tTypeEnt WHERE LckTypeID = '1'"))
        ' The next ID is 2 even for branch 002, so numbering runs on across branches.
        Assert.Equal("2", Value(scr.FnFetchFrmDB(KeyRequest("LCKTYP", "N", "", strBr:="002"))(1), "LCK_tTypeEnt", "LckTypeID"))
    End Sub

    <Fact>
    Public Sub CreateWithCheckerWaitsInTheQueue()
        Assert.Equal("P006", Codes(Create("LCKTYPC")))
        Assert.Equal("N", Exec("SELECT Approve FROM LCK_tTypeEnt WHERE LckTypeID = '1'"))
        ' For a type, ScrMVal in the queue is the type ID alone, and the queued screen XML holds
        ' the entered values.
        Assert.Contains("<LckTypeID>1</LckTypeID>", Exec("SELECT ScrXML FROM FRW_tUnAuth WHERE MnuID = 'LCKTYPC' AND ScrMVal = '1'"))
    End Sub

    <Fact>
    Public Sub IdTakenMeanwhileGivesTheNextOne()
        Dim scrA As OM_LckTypeEnt = Screen(), scrB As OM_LckTypeEnt = Screen()
        scrA.FnFetchFrmDB(KeyRequest("LCKTYP", "N", ""))
        scrB.FnFetchFrmDB(KeyRequest("LCKTYP", "N", ""))
        scrA.FnSetToDB(TypeRequest("LCKTYP", "NC", "1"), "N")
        scrA.FnDeleteFrmDB(TypeRequest("LCKTYP", "D", "1"))
        ' A saves 1 and deletes it again, yet B's save with ID 1 is moved to 2. The closing ": 2"
        ' in the message names the ID actually used, and a deleted ID is not handed out again.
        Dim ret() As String = scrB.FnSetToDB(TypeRequest("LCKTYP", "NC", "1", "30"), "N")
        Assert.Equal("P010,P020", Codes(ret(1)))
        Assert.EndsWith(": 2", XElement.Parse(ret(1)).Element("ERRMSG").Element("MSG").Value)
        Assert.Equal("30", Exec("SELECT SecPercentUBound FROM LCK_tTypeEnt WHERE LckTypeID = '2'"))
    End Sub

    <Fact>
    Public Sub TypeInTheMasterOrAWrongFieldIsRefused()
        Create("LCKTYP")
        ' Saving an ID already in the master gives V002 with status "1". The field check below
        ' gives status "0", so the two kinds of refusal can be told apart.
        Dim ret() As String = Screen().FnSetToDB(TypeRequest("LCKTYP", "NC", "1"), "N")
        Assert.Equal("1", ret(0))
        Assert.Equal("V002", Codes(ret(1)))
        ' Upper bound 5 is below the lower bound 10. The error's CTRL names SecPercentUBound, and
        ' the reply's task row is TSK_ENB.
        ret = Screen().FnSetToDB(TypeRequest("LCKTYP", "NC", "2", "5"), "N")
        Assert.Equal("0", ret(0))
        Assert.Equal("SecPercentUBound", XElement.Parse(ret(1)).Element("ERRMSG").Element("MSG").Attribute("CTRL").Value)
        Assert.Equal("TSK_ENB", Entity(ret(1), "evTASKNAME"))
        Assert.Equal("1", Exec("SELECT COUNT(*) FROM LCK_tTypeEnt"))
        ' A data call that fails reaches the caller, and the transaction is rolled back.
        Exec("DROP TABLE LCK_tTypeEnt_H")
        ' Dropping the history table makes the save fail after the master insert would have taken
        ' place.
        Assert.ThrowsAny(Of Exception)(Function() Screen().FnSetToDB(TypeRequest("LCKTYP", "NC", "2"), "N"))
        ' The count staying at 1 means no type 2 survives the failed save.
        Assert.Equal("1", Exec("SELECT COUNT(*) FROM LCK_tTypeEnt"))
    End Sub

    <Fact>
    Public Sub DraftIsSavedLoadedReplacedAndCreated()
        Dim scr As OM_LckTypeEnt = Screen()
        ' A draft with upper bound 40 is stored in FRW_tDraft, not in the master.
        Assert.Equal("P005", Codes(scr.FnSetToDB(TypeRequest("LCKTYP", "NF", "1", "40"), "N")(1)))
        Dim strPKID As String = Exec("SELECT HDU_PK_ID FROM FRW_tDraft")
        Dim ret() As String = scr.FnFetchFrmDB(KeyRequest("LCKTYP", "G", "", strPKID))
        Assert.Equal("40", Value(ret(1), "LCK_tTypeEnt", "SecPercentUBound"))
        ' The G reply echoes the draft key in TBLCONTROLDEF, so a later GF or GC from this screen
        ' names the same draft.
        Assert.Equal(strPKID, Value(ret(1), "TBLCONTROLDEF", "HDU_PK_ID"))
        Assert.Equal("P005", Codes(scr.FnSetToDB(TypeRequest("LCKTYP", "GF", "1", "45", strPKID), "N")(1)))
        ' GF rewrites the stored draft XML in place with the new bound 45.
        Assert.Contains("<SecPercentUBound>45</SecPercentUBound>", Exec("SELECT ScrXML FROM FRW_tDraft"))
        Assert.Equal("P020", Codes(scr.FnSetToDB(TypeRequest("LCKTYP", "GC", "1", "45", strPKID), "N")(1)))
        Assert.Equal("45", Exec("SELECT SecPercentUBound FROM LCK_tTypeEnt WHERE LckTypeID = '1'"))
        ' GC creates type 1 with bound 45 and removes the draft.
        Assert.Equal("0", Exec("SELECT COUNT(*) FROM FRW_tDraft"))
    End Sub

    <Fact>
    Public Sub ModifyWithoutCheckerChangesTheTypeAtOnce()
        Create("LCKTYP")
        Dim scr As OM_LckTypeEnt = Screen()
        Dim ret() As String = scr.FnFetchFrmDB(KeyRequest("LCKTYP", "M", "1"))
        Assert.Equal("-1", ret(0))
        Assert.Equal("20", Value(ret(1), "LCK_tTypeEnt", "SecPercentUBound"))
        ' MAKER2 modifies a type that MAKER1 created. Without a checker the change is immediate
        ' and the row stays approved with SendToEdit N.
        Assert.Equal("P001", Codes(scr.FnSetToDB(TypeRequest("LCKTYP", "MC", "1", "60", strUsr:="MAKER2"), "N")(1)))
        Assert.Equal("60|MAKER2|Y|N", Exec("SELECT SecPercentUBound || '|' || LstModBy || '|' || Approve || '|' || SendToEdit FROM LCK_tTypeEnt WHERE LckTypeID = '1'"))
        ' Modifying type 9, which does not exist, gives V002 with status "1".
        ret = scr.FnSetToDB(TypeRequest("LCKTYP", "MC", "9"), "N")
        Assert.Equal({"1", "V002"}, {ret(0), Codes(ret(1))})
        ' An upper bound of 5 breaks the bounds rule and gives V002 with status "0".
        ret = scr.FnSetToDB(TypeRequest("LCKTYP", "MC", "1", "5"), "N")
        Assert.Equal({"0", "V002"}, {ret(0), Codes(ret(1))})
    End Sub

    <Fact>
    Public Sub ModifyWithCheckerIsQueuedUntilApproved()
        Create("LCKTYP")
        Dim scr As OM_LckTypeEnt = Screen()
        Assert.Equal("P001", Codes(scr.FnSetToDB(TypeRequest("LCKTYPC", "MC", "1", "60"), "N")(1)))
        ' A second queued modify of the same type is accepted while the first still waits.
        Assert.Equal("P001", Codes(scr.FnSetToDB(TypeRequest("LCKTYPC", "MC", "1", "70"), "N")(1)))
        ' The master keeps 20 until approval, and SendToEdit marks the pending change.
        Assert.Equal("20|Y", Exec("SELECT SecPercentUBound || '|' || SendToEdit FROM LCK_tTypeEnt WHERE LckTypeID = '1'"))
        ' The checker-menu fetch shows 70, the value of the latest modify.
        Assert.Equal("70", Value(scr.FnFetchFrmDB(KeyRequest("LCKTYPC", "M", "1"))(1), "LCK_tTypeEnt", "SecPercentUBound"))
        ' From branch 002 the pending change belongs to another branch, giving P009.
        Assert.Equal("P009", Codes(Screen().FnFetchFrmDB(KeyRequest("LCKTYPC", "M", "1", strBr:="002"))(1)))
        Assert.Equal("P003", Codes(Screen().FnSetToDB(TypeRequest("LCKTYPC", "A", "1", strUsr:="CHECKER1"), "N")(1)))
        ' After approval the master holds 70 and SendToEdit is back to N.
        Assert.Equal("70|N", Exec("SELECT SecPercentUBound || '|' || SendToEdit FROM LCK_tTypeEnt WHERE LckTypeID = '1'"))
    End Sub

    <Fact>
    Public Sub ModifyOfAnUnknownTypeGivesV002()
        ' Status "1" with V002 matches the NC and MC refusals for a type ID that is unknown or
        ' already taken.
        Dim ret() As String = Screen().FnFetchFrmDB(KeyRequest("LCKTYP", "M", "9"))
        Assert.Equal("1", ret(0))
        Assert.Equal("V002", Codes(ret(1)))
    End Sub

    <Fact>
    Public Sub CheckerLoadsAndApprovesTheQueuedType()
        ' The type is queued with upper bound 55, so the checker's load can be told apart from the
        ' default 20.
        Create("LCKTYPC", "55")
        Dim scr As OM_LckTypeEnt = Screen()
        Dim ret() As String = scr.FnFetchFrmDB(KeyRequest("LCKTYPC", "U", "", Exec("SELECT HDU_PK_ID FROM FRW_tUnAuth"), "CHECKER1"))
        Assert.Equal("55", Value(ret(1), "LCK_tTypeEnt", "SecPercentUBound"))
        ret = scr.FnSetToDB(TypeRequest("LCKTYPC", "A", "1", strUsr:="CHECKER1"), "N")
        Assert.Equal("P003", Codes(ret(1)))
        Assert.Equal("Y|55|CHECKER1", Exec("SELECT Approve || '|' || SecPercentUBound || '|' || LstApprvdBy FROM LCK_tTypeEnt WHERE LckTypeID = '1'"))
        ' Approval writes exactly one history row for the type and empties the queue.
        Assert.Equal("1", Exec("SELECT COUNT(*) FROM LCK_tTypeEnt_H WHERE LckTypeID = '1'"))
        Assert.Equal("0", Exec("SELECT COUNT(*) FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub ApproveIsRefusedWhenNothingIsPendingToItsMakerOrFromAnotherBranch()
        Create("LCKTYP")
        ' The type was created without a checker, so nothing is pending and approval gets P014.
        Assert.Equal("P014", Codes(Screen().FnSetToDB(TypeRequest("LCKTYPC", "A", "1", strUsr:="CHECKER1"), "N")(1)))
        Screen().FnSetToDB(TypeRequest("LCKTYPC", "MC", "1", "60"), "N")
        ' The maker of the queued change cannot approve it; the reply is P007 with "0".
        Dim ret() As String = Screen().FnSetToDB(TypeRequest("LCKTYPC", "A", "1"), "N")
        Assert.Equal({"0", "P007"}, {ret(0), Codes(ret(1))})
        ' A checker from branch 002 gets V040.
        Assert.Equal("V040", Codes(Screen().FnSetToDB(TypeRequest("LCKTYPC", "A", "1", strUsr:="CHECKER1", strBr:="002"), "N")(1)))
        ' After the three refused approvals, the master still holds 20 and the single queued row
        ' remains.
        Assert.Equal("20|1", Exec("SELECT SecPercentUBound || '|' || (SELECT COUNT(*) FROM FRW_tUnAuth) FROM LCK_tTypeEnt"))
    End Sub

    <Fact>
    Public Sub RejectRemovesTheEntryAndMarksTheType()
        Create("LCKTYPC")
        Assert.Equal("P004", Codes(Screen().FnSetToDB(TypeRequest("LCKTYPC", "R", "1", strUsr:="CHECKER1"), "N")(1)))
        ' Rejecting a queued new type keeps the master row with Reject Y and removes its queue
        ' entry.
        Assert.Equal("Y|0", Exec("SELECT Reject || '|' || (SELECT COUNT(*) FROM FRW_tUnAuth) FROM LCK_tTypeEnt"))
        Dim ret() As String = Screen().FnSetToDB(TypeRequest("LCKTYPC", "R", "1", strUsr:="CHECKER1"), "N")
        ' A second reject finds nothing queued and gets E001.
        Assert.Equal({"0", "E001"}, {ret(0), Codes(ret(1))})
    End Sub

    <Fact>
    Public Sub ViewShowsTheMasterAndHistoryItsRow()
        Create("LCKTYP", "33")
        Dim scr As OM_LckTypeEnt = Screen()
        Assert.Equal("33", Value(scr.FnFetchFrmDB(KeyRequest("LCKTYP", "V", "1"))(1), "LCK_tTypeEnt", "SecPercentUBound"))
        ' The history row written at creation carries the created bound 33.
        Dim ret() As String = scr.FnFetchFrmDB(KeyRequest("LCKTYP", "H", "1", Exec("SELECT HDU_PK_ID FROM LCK_tTypeEnt_H")))
        Assert.Equal("-1", ret(0))
        Assert.Equal("33", Value(ret(1), "LCK_tTypeEnt", "SecPercentUBound"))
        ' An HDU_PK_ID with no history row gets P019.
        ret = scr.FnFetchFrmDB(KeyRequest("LCKTYP", "H", "1", "99"))
        Assert.Equal("P019", Codes(ret(1)))
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheTypeAndItsEntries()
        Create("LCKTYPC")
        ' Deleting a type that is still queued removes both its master row and its queue entry.
        Assert.Equal("P002", Codes(Screen().FnDeleteFrmDB(TypeRequest("LCKTYPC", "D", "1"))(1)))
        Assert.Equal("0|0", Exec("SELECT (SELECT COUNT(*) FROM LCK_tTypeEnt) || '|' || (SELECT COUNT(*) FROM FRW_tUnAuth)"))
        ' Type 7 does not exist, so the delete gets V099 with "0".
        Dim ret() As String = Screen().FnDeleteFrmDB(TypeRequest("LCKTYP", "D", "7"))
        Assert.Equal({"0", "V099"}, {ret(0), Codes(ret(1))})
    End Sub

    <Fact>
    Public Sub ListItemsAnswerTheListOfAPurpose()
        Dim strList As String = Screen().FnRtnListItem("Branch", KeyRequest("LCKTYP", "N", ""))
        ' Assert.Equal on the array checks both the branch IDs and their order: exactly 001 then
        ' 002.
        Assert.Equal({"001", "002"}, XElement.Parse(strList).Elements("Branch").Select(Function(e) e.Element("BrID").Value).ToArray())
    End Sub
End Class
