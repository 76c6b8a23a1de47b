Imports WELNONO.OM_Locker

''' <summary>The locker account opening screen against a new database; each screen is opened with FnInitPage.</summary>
Public Class AcctCreationTests
    Inherits Front

    ''' <summary>
    ''' xUnit creates a new instance of the class for each test, so each Fact runs against its own
    ''' new database. Front's constructor has already set the en-GB culture before this runs.
    ''' </summary>
    Public Sub New()
        NewDatabase()
    End Sub

    ''' <summary>
    ''' Builds an account request for branch 001, customer C001, product LCK01 and user MAKER1
    ''' unless a caller overrides them. The default expiry 14-01-2027 matches the one the screen
    ''' fills in when strExpiry is sent as "" (see NewDrawsTheIdTenureExpiryAndCharges).
    ''' TBLCONTROLDEF carries the HDU_PK_ID of a draft, a queue entry or a history row, depending on
    ''' the operation.
    ''' </summary>
    Private Shared Function AcctRequest(ByVal strMnu As String, ByVal strOprtn As String, ByVal strAcctID As String, Optional ByVal strCusID As String = "C001", Optional ByVal strAcctLevelAdd As String = "N", Optional ByVal strAddress As String = "",
                                        Optional ByVal strPKID As String = "", Optional ByVal strUsr As String = "MAKER1", Optional ByVal strPrdID As String = "LCK01", Optional ByVal strChargeId As String = "", Optional ByVal strExpiry As String = "14-01-2027") As String
        Return Request(strMnu, strOprtn, Detail(Row("LCK_tInstEnt", "BrID=001", "PrdID=" & strPrdID, "AcctID=" & strAcctID, "CusID=" & strCusID, "AcctName=A Holder", "CyID=", "OpeningDt=15-01-2026", "TennureMonths=12", "ExpiryDt=" & strExpiry, "AccStatus=Open", "AcctLevelAdd=" & strAcctLevelAdd),
                                              Row("CUS_tCusMst", "DOB="), Row("LON_tAcctCharges", "ChargeId=" & strChargeId), Row("SAM_tAddDetl", "ADDRESS=" & strAddress, "AddressHdn="),
                                              Row("TBLCONTROL", "OprBrID=001", "BusnsDate=", "ScrMVal=", "MnuID=", "AddressRdOnly="), Row("TBLCONTROLDEF", "HDU_PK_ID=" & strPKID), Row("TBLOMTASK", "CTLID=")), strUsr)
    End Function

    ''' <summary>A screen as the front end opens it: the object, its files, FnInitPage.</summary>
    Private Shared Function Open(ByVal strMnu As String, Optional ByVal strUsr As String = "MAKER1") As OM_AcctCreation
        Dim scr As New OM_AcctCreation With {.ScrXmlSchema = ScreenFile("AcctCreation.xsd"), .ScrXmlCaption = ScreenFile("AcctCreation.caption.xml")}
        ' Operation N with no account ID is how a screen is first opened; the reply is not used.
        scr.FnInitPage(AcctRequest(strMnu, "N", "", strUsr:=strUsr))
        Return scr
    End Function

    ''' <summary>The customer's address as TXTCusID shows it, marked for the account by CHKAcctLevelAdd.</summary>
    Private Shared Function AccountAddress(ByVal scr As OM_AcctCreation) As String
        ' The first event returns the customer's address rows. Sending them back with AcctLevelAdd
        ' "Y" through the checkbox event marks them STATUS "I", and that marked address is what
        ' Create sends for an account-level address.
        Dim strAddress As String = Value(scr.FnCallFrmUIEvent(AcctRequest("LCKACC", "N", "1"), "TXTCusID", "TextChanged")(1), "SAM_tAddDetl", "ADDRESS")
        Return Value(scr.FnCallFrmUIEvent(AcctRequest("LCKACC", "N", "1", strAcctLevelAdd:="Y", strAddress:=strAddress), "CHKAcctLevelAdd", "CheckedChanged")(1), "SAM_tAddDetl", "ADDRESS")
    End Function

    ''' <summary>N then NC on the screen given, else on a new one; answers NC's reply.</summary>
    Private Shared Function Create(ByVal strMnu As String, Optional ByVal strAcctLevelAdd As String = "N", Optional ByVal scr As OM_AcctCreation = Nothing) As String()
        If scr Is Nothing Then scr = Open(strMnu)
        ' Operation N draws the next account ID into the reply, which is 1 on a new database, and
        ' NC then stores under it. Two Creates on one database therefore store accounts 1 and 2.
        Dim strID As String = Value(scr.FnFetchFrmDB(AcctRequest(strMnu, "N", ""))(1), "LCK_tInstEnt", "AcctID")
        ' Without an account-level address, the request's ADDRESS is left empty.
        Dim strAddress As String = If(strAcctLevelAdd = "Y", AccountAddress(scr), "")
        Return scr.FnSetToDB(AcctRequest(strMnu, "NC", strID, strAcctLevelAdd:=strAcctLevelAdd, strAddress:=strAddress, strChargeId:="C1|C2"), "N")
    End Function

    ''' <summary>
    ''' Reads only account 1. Callers join several columns with SQLite's || into one "a|b|c" string,
    ''' so a single assert checks them all.
    ''' </summary>
    Private Shared Function Stored(ByVal strColumns As String) As String
        Return Exec("SELECT " & strColumns & " FROM LCK_tInstEnt WHERE AcctID = '1'")
    End Function

    <Fact>
    Public Sub InitPageFillsBranchDatesAndProduct()
        ' The screen is built by hand rather than with Open so that PrdID can be sent blank:
        ' FnInitPage still fills in LCK01. The branch 001 and date 15-01-2026 match the evBrId and
        ' evBusnsDt that Request sends.
        Dim scr As New OM_AcctCreation With {.ScrXmlSchema = ScreenFile("AcctCreation.xsd"), .ScrXmlCaption = ScreenFile("AcctCreation.caption.xml")}
        Dim ret() As String = scr.FnInitPage(AcctRequest("LCKACC", "N", "", strPrdID:=""))
        Assert.Equal({"001", "15-01-2026", "LCK01"}, {Value(ret(1), "LCK_tInstEnt", "BrID"), Value(ret(1), "LCK_tInstEnt", "OpeningDt"), Value(ret(1), "LCK_tInstEnt", "PrdID")})
        Assert.Equal({"001", "15-01-2026"}, {Value(ret(1), "TBLCONTROL", "OprBrID"), Value(ret(1), "TBLCONTROL", "BusnsDate")})
    End Sub

    <Fact>
    Public Sub NewDrawsTheIdTenureExpiryAndCharges()
        Dim scr As OM_AcctCreation = Open("LCKACC")
        ' Expiry is sent blank so the reply shows the one the screen fills in: 14-01-2027, one day
        ' short of 12 months after the 15-01-2026 opening date. The 12 and the charges C1|C2 match
        ' product LCK01's rows inserted by NewDatabase.
        Dim ret() As String = scr.FnFetchFrmDB(AcctRequest("LCKACC", "N", "", strExpiry:=""))
        Assert.Equal("-1", ret(0))
        Assert.Equal({"1", "12", "14-01-2027"}, {Value(ret(1), "LCK_tInstEnt", "AcctID"), Value(ret(1), "LCK_tInstEnt", "TennureMonths"), Value(ret(1), "LCK_tInstEnt", "ExpiryDt")})
        Assert.Equal("C1|C2", Value(ret(1), "LON_tAcctCharges", "ChargeId"))
        ' A product missing from LON_tPrdMst gives status "0" and message V002 instead of an ID.
        ret = scr.FnFetchFrmDB(AcctRequest("LCKACC", "N", "", strPrdID:="XX"))
        Assert.Equal("0", ret(0))
        Assert.Equal("V002", Codes(ret(1)))
    End Sub

    <Fact>
    Public Sub CustomerAddressAndChargeEvents()
        Dim scr As OM_AcctCreation = Open("LCKACC")
        ' C001 is the only customer NewDatabase inserts. The event fills in its name, date of
        ' birth and home address rows from it.
        Dim ret() As String = scr.FnCallFrmUIEvent(AcctRequest("LCKACC", "N", "1"), "TXTCusID", "TextChanged")
        Assert.Equal({"A Holder", "01-01-1980"}, {Value(ret(1), "LCK_tInstEnt", "AcctName"), Value(ret(1), "CUS_tCusMst", "DOB")})
        Dim strAddress As String = Value(ret(1), "SAM_tAddDetl", "ADDRESS")
        Assert.Contains("ADDRESS1=""1 High Street""", strAddress)

        ' Checking CHKAcctLevelAdd marks the returned rows STATUS "I" and makes the address
        ' editable (AddressRdOnly "N"). Unchecking it with those rows clears the status and sets
        ' AddressRdOnly back to "Y".
        ret = scr.FnCallFrmUIEvent(AcctRequest("LCKACC", "N", "1", strAcctLevelAdd:="Y", strAddress:=strAddress), "CHKAcctLevelAdd", "CheckedChanged")
        Assert.Contains("STATUS=""I""", Value(ret(1), "SAM_tAddDetl", "ADDRESS"))
        Assert.Equal("N", Value(ret(1), "TBLCONTROL", "AddressRdOnly"))
        ret = scr.FnCallFrmUIEvent(AcctRequest("LCKACC", "N", "1", strAddress:=Value(ret(1), "SAM_tAddDetl", "ADDRESS")), "CHKAcctLevelAdd", "CheckedChanged")
        Assert.Contains("STATUS=""""", Value(ret(1), "SAM_tAddDetl", "ADDRESS"))
        Assert.Equal("Y", Value(ret(1), "TBLCONTROL", "AddressRdOnly"))

        Assert.Equal("C1|C2", Value(scr.FnCallFrmUIEvent(AcctRequest("LCKACC", "N", "1"), "CKLChargeId", "SelectedIndexChanged")(1), "LON_tAcctCharges", "ChargeId"))
        ' C999 does not exist, so the event fails with "0" and V002, just as the unknown product
        ' did.
        ret = scr.FnCallFrmUIEvent(AcctRequest("LCKACC", "N", "1", strCusID:="C999"), "TXTCusID", "TextChanged")
        Assert.Equal("0", ret(0))
        Assert.Equal("V002", Codes(ret(1)))
    End Sub

    <Fact>
    Public Sub CreateWithoutCheckerStoresTheAccountChargesAndItsAddress()
        Dim scr As OM_AcctCreation = Open("LCKACC")
        ' One screen creates twice. Each Create draws a new ID, so the second stores account 2,
        ' whose address row has the ID 001|LCK01|2 (branch, product, account).
        Dim ret() As String = Create("LCKACC", "Y", scr)
        Assert.Equal("-1", ret(0))
        Assert.Equal("P020", Codes(ret(1)))
        Assert.Equal("P020", Codes(Create("LCKACC", "Y", scr)(1)))
        Assert.Equal("1 High Street", Exec("SELECT ADDRESS1 FROM SAM_tAddDetl WHERE PURPOSE = 'LCKACCT' AND ID = '001|LCK01|2'"))
        ' LCKACC has no checker, so account 1 is stored approved with LstApprvdBy AUTO. Its
        ' charges and its account-level address row are stored approved too.
        Assert.Equal("Y|AUTO|Y", Stored("Approve || '|' || LstApprvdBy || '|' || AcctLevelAdd"))
        Assert.Equal("C1|C2", Exec("SELECT GROUP_CONCAT(ChargeId, '|') FROM LON_tAcctCharges WHERE AcctID = '1' AND Approve = 'Y'"))
        Assert.Equal("1 High Street|Y", Exec("SELECT ADDRESS1 || '|' || APPROVE FROM SAM_tAddDetl WHERE PURPOSE = 'LCKACCT' AND ID = '001|LCK01|1'"))
    End Sub

    <Fact>
    Public Sub CreateWithCheckerWaitsInTheQueue()
        ' LCKACCC needs a checker. The account is stored unapproved with SendToEdit "Y", and one
        ' queue entry is keyed by the menu and ScrMVal 001|LCK01|1.
        Assert.Equal("P006", Codes(Create("LCKACCC")(1)))
        Assert.Equal("N|Y", Stored("Approve || '|' || SendToEdit"))
        Assert.Equal("1", Exec("SELECT COUNT(*) FROM FRW_tUnAuth WHERE MnuID = 'LCKACCC' AND ScrMVal = '001|LCK01|1'"))
    End Sub

    <Fact>
    Public Sub IdTakenMeanwhileGivesANewOne()
        ' Both screens draw ID 1 before either stores. A stores 1, so B's NC with 1 gets P010
        ' along with P020, receives ID 2 in the reply and stores that, leaving two accounts.
        Dim scrA As OM_AcctCreation = Open("LCKACC"), scrB As OM_AcctCreation = Open("LCKACC")
        scrA.FnFetchFrmDB(AcctRequest("LCKACC", "N", ""))
        scrB.FnFetchFrmDB(AcctRequest("LCKACC", "N", ""))
        scrA.FnSetToDB(AcctRequest("LCKACC", "NC", "1"), "N")
        Dim ret() As String = scrB.FnSetToDB(AcctRequest("LCKACC", "NC", "1"), "N")
        Assert.Equal("P010,P020", Codes(ret(1)))
        Assert.Equal("2", Value(ret(1), "LCK_tInstEnt", "AcctID"))
        Assert.Equal("2", Exec("SELECT COUNT(*) FROM LCK_tInstEnt"))
    End Sub

    <Fact>
    Public Sub AFailedStepKeepsNothing()
        ' GC names draft 99, which does not exist, so it fails with E001 and no account row is
        ' left behind.
        Dim ret() As String = Open("LCKACC").FnSetToDB(AcctRequest("LCKACC", "GC", "1", strPKID:="99"), "N")
        Assert.Equal({"0", "E001"}, {ret(0), Codes(ret(1))})
        Assert.Equal("0", Exec("SELECT COUNT(*) FROM LCK_tInstEnt"))
    End Sub

    <Fact>
    Public Sub DraftIsSavedLoadedReplacedAndCreated()
        Dim scr As OM_AcctCreation = Open("LCKACC")
        ' NF saves a draft (P005) in FRW_tDraft. Its HDU_PK_ID lets G load the draft back, GF
        ' replace it and GC create the account from it. After that the account holds the replaced
        ' expiry and the draft is gone.
        Assert.Equal("P005", Codes(scr.FnSetToDB(AcctRequest("LCKACC", "NF", "1", strExpiry:="01-01-2027"), "N")(1)))
        Dim strPKID As String = Exec("SELECT HDU_PK_ID FROM FRW_tDraft")
        Assert.Equal("01-01-2027", Value(scr.FnFetchFrmDB(AcctRequest("LCKACC", "G", "1", strPKID:=strPKID))(1), "LCK_tInstEnt", "ExpiryDt"))
        Assert.Equal("P005", Codes(scr.FnSetToDB(AcctRequest("LCKACC", "GF", "1", strPKID:=strPKID, strExpiry:="02-01-2027"), "N")(1)))
        Assert.Equal("P020", Codes(scr.FnSetToDB(AcctRequest("LCKACC", "GC", "1", strPKID:=strPKID, strExpiry:="02-01-2027"), "N")(1)))
        Assert.Equal("02-01-2027|0", Stored("ExpiryDt || '|' || (SELECT COUNT(*) FROM FRW_tDraft)"))
    End Sub

    <Fact>
    Public Sub ModifyLoadsTheAccountAndStoresTheChange()
        ' Account 1 is created without a checker and with an account-level address. M then loads
        ' it back even though the request's customer ID is blank.
        Create("LCKACC", "Y")
        Dim scr As OM_AcctCreation = Open("LCKACC")
        Dim ret() As String = scr.FnFetchFrmDB(AcctRequest("LCKACC", "M", "1", "", strExpiry:=""))
        Assert.Equal("-1", ret(0))
        Assert.Equal({"C001", "14-01-2027", "01-01-1980", "C1|C2"}, {Value(ret(1), "LCK_tInstEnt", "CusID"), Value(ret(1), "LCK_tInstEnt", "ExpiryDt"), Value(ret(1), "CUS_tCusMst", "DOB"), Value(ret(1), "LON_tAcctCharges", "ChargeId")})
        Dim strAddress As String = Value(ret(1), "SAM_tAddDetl", "Address")
        Assert.Contains("1 High Street", strAddress)
        ' MC with only C1 replaces the charges, leaving one row, and stamps LstModBy with the
        ' maker. MC on account 7, which does not exist, fails with E001.
        Assert.Equal("P001", Codes(scr.FnSetToDB(AcctRequest("LCKACC", "MC", "1", strExpiry:="20-01-2027", strChargeId:="C1"), "N")(1)))
        Assert.Equal("20-01-2027|MAKER1|C1", Stored("ExpiryDt || '|' || LstModBy || '|' || (SELECT GROUP_CONCAT(ChargeId) FROM LON_tAcctCharges)"))
        ret = scr.FnSetToDB(AcctRequest("LCKACC", "MC", "7"), "N")
        Assert.Equal({"0", "E001"}, {ret(0), Codes(ret(1))})

        ' With a checker, an address row added on the screen ("I") is stored pending; the others stay as they are.
        strAddress = strAddress.Replace("</ROWS>", "<ITEMDET SUBID=""1"" ADDTYPE=""OFFICE"" ADDRESS1=""2 Low Road"" STATUS=""I"" /></ROWS>")
        Assert.Equal("P001", Codes(Open("LCKACCC").FnSetToDB(AcctRequest("LCKACCC", "MC", "1", strAcctLevelAdd:="Y", strAddress:=strAddress, strExpiry:="25-01-2027"), "N")(1)))
        ' The stored expiry stays 20-01-2027 and the change waits in the queue, with SendToEdit
        ' "Y". M on the checker menu then shows the pending 25-01-2027, while M on account 7
        ' answers "1".
        Assert.Equal("20-01-2027|Y|1|HOME Y,OFFICE N", Stored("ExpiryDt || '|' || SendToEdit || '|' || (SELECT COUNT(*) FROM FRW_tUnAuth) || '|' || (SELECT GROUP_CONCAT(ADDTYPE || ' ' || APPROVE) FROM SAM_tAddDetl WHERE PURPOSE = 'LCKACCT')"))
        Assert.Equal("25-01-2027", Value(Open("LCKACCC").FnFetchFrmDB(AcctRequest("LCKACCC", "M", "1", strExpiry:=""))(1), "LCK_tInstEnt", "ExpiryDt"))
        Assert.Equal("1", Open("LCKACC").FnFetchFrmDB(AcctRequest("LCKACC", "M", "7"))(0))
    End Sub

    <Fact>
    Public Sub CheckerApprovesTheAccountWithItsAddress()
        ' Created on the checker menu with an account-level address, so it waits in the queue. The
        ' checker loads it with U and the queue entry's HDU_PK_ID.
        Create("LCKACCC", "Y")
        Dim scr As OM_AcctCreation = Open("LCKACCC", "CHECKER1")
        Dim ret() As String = scr.FnFetchFrmDB(AcctRequest("LCKACCC", "U", "", strPKID:=Exec("SELECT HDU_PK_ID FROM FRW_tUnAuth"), strUsr:="CHECKER1"))
        Dim strAddress As String = Value(ret(1), "SAM_tAddDetl", "ADDRESS")
        Assert.Equal("1", Value(ret(1), "LCK_tInstEnt", "AcctID"))
        ' MAKER1 made the entry, so MAKER1's own approval is refused with "0" and P007.
        ret = Open("LCKACCC").FnSetToDB(AcctRequest("LCKACCC", "A", "1"), "N")
        Assert.Equal({"0", "P007"}, {ret(0), Codes(ret(1))})
        ' The checker's approval (P003) marks the account approved and clears SendToEdit. It also
        ' leaves one row in LCK_tInstEnt_H, empties the queue and approves the address row.
        ret = scr.FnSetToDB(AcctRequest("LCKACCC", "A", "1", strAcctLevelAdd:="Y", strAddress:=strAddress, strChargeId:="C1|C2", strUsr:="CHECKER1"), "N")
        Assert.Equal("P003", Codes(ret(1)))
        Assert.Equal("Y|N|CHECKER1|1|0", Stored("Approve || '|' || SendToEdit || '|' || LstApprvdBy || '|' || (SELECT COUNT(*) FROM LCK_tInstEnt_H) || '|' || (SELECT COUNT(*) FROM FRW_tUnAuth)"))
        Assert.Equal("Y", Exec("SELECT APPROVE FROM SAM_tAddDetl WHERE PURPOSE = 'LCKACCT'"))
    End Sub

    <Fact>
    Public Sub RejectRemovesTheEntryAndMarksTheAccount()
        Create("LCKACCC")
        ' A reject by the checker (P004) sets Reject "Y" on the account and removes the queue
        ' entry. A second reject finds nothing pending and fails with E001.
        Assert.Equal("P004", Codes(Open("LCKACCC", "CHECKER1").FnSetToDB(AcctRequest("LCKACCC", "R", "1", strUsr:="CHECKER1"), "N")(1)))
        Assert.Equal("Y|0", Stored("Reject || '|' || (SELECT COUNT(*) FROM FRW_tUnAuth)"))
        Dim ret() As String = Open("LCKACCC", "CHECKER1").FnSetToDB(AcctRequest("LCKACCC", "R", "1", strUsr:="CHECKER1"), "N")
        Assert.Equal({"0", "E001"}, {ret(0), Codes(ret(1))})
    End Sub

    <Fact>
    Public Sub ViewAndHistory()
        ' After a create without a checker, LCK_tInstEnt_H holds a row whose HDU_PK_ID the H
        ' operation loads. V and H both show the stored expiry, and V on account 7 answers "1"
        ' with P019.
        Create("LCKACC")
        Dim scr As OM_AcctCreation = Open("LCKACC")
        Assert.Equal("14-01-2027", Value(scr.FnFetchFrmDB(AcctRequest("LCKACC", "V", "1", strExpiry:=""))(1), "LCK_tInstEnt", "ExpiryDt"))
        Dim ret() As String = scr.FnFetchFrmDB(AcctRequest("LCKACC", "H", "1", strExpiry:="", strPKID:=Exec("SELECT HDU_PK_ID FROM LCK_tInstEnt_H")))
        Assert.Equal({"-1", "14-01-2027"}, {ret(0), Value(ret(1), "LCK_tInstEnt", "ExpiryDt")})
        ret = scr.FnFetchFrmDB(AcctRequest("LCKACC", "V", "7"))
        Assert.Equal({"1", "P019"}, {ret(0), Codes(ret(1))})
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheAccount()
        Create("LCKACC")
        ' Deleting (P002) removes both the account and its charge rows.
        Assert.Equal("P002", Codes(Open("LCKACC").FnDeleteFrmDB(AcctRequest("LCKACC", "D", "1"))(1)))
        Assert.Equal("0|0", Exec("SELECT (SELECT COUNT(*) FROM LCK_tInstEnt) || '|' || (SELECT COUNT(*) FROM LON_tAcctCharges)"))
    End Sub

    <Fact>
    Public Sub ListOfTheProductsCharges()
        ' The list is XML with one LCharge element per charge of product LCK01, each carrying its
        ' ChargeId.
        Dim strList As String = Open("LCKACC").FnRtnListItem("LCharge", AcctRequest("LCKACC", "N", ""))
        Assert.Equal({"C1", "C2"}, XElement.Parse(strList).Elements("LCharge").Select(Function(e) e.Element("ChargeId").Value).ToArray())
    End Sub
End Class
