' Loads, checks and saves one account record whose data travels as XML between the screen and the
' database layer. Each public entry point parses the incoming XML into the event collection
' ColnEntVar and the datasets Ds and DsRtn. It then opens a connection keyed by strUnqID, runs the
' branch chosen by the operation tag, and returns a string array: slot 0 holds a status ("-1" on
' success, "0" or "1" otherwise) and slot 1 holds the screen XML with any messages merged in.
' Save, delete and approval paths run inside one snapshot transaction that commits only when every
' step reports "-1". Working state lives in class fields shared by all methods, so calls on one
' instance must not overlap. StrConn is set only by FnInitPage, and the schema and caption only
' through their properties, so both must be set before the other entry points run on a fresh
' instance.
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTDeveloper
Public Class OM_AcctCreation

#Region "Global Variable Declaration Zone"

    ''' <summary>
    ''' Helper objects are created once per instance and reused by every call. objWELNONOGEN reads
    ''' values from the event collection and writes them back into it, objXMLMsg turns XML into the
    ''' collection plus a dataset and back, and objTDll converts between XML strings and DataSets.
    ''' </summary>
    Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objXMLMsg As New clsXMLMessage
    Dim ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO

    Dim objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objDAL As New WELNONO.DAL_Locker.DAL_AcctCreation
    ''' <summary>
    ''' objTxn keeps the open connection and transaction under the key strUnqID. Each create, begin,
    ''' commit, rollback and close in this class passes that same key, so strUnqID must not change
    ''' between opening and closing within a call.
    ''' </summary>
    Dim objTxn As New DAComCon
    Dim objBbkConfig As New CBS_Config

    Dim objBL As New WELNONO.BL_Locker.BL_AcctCreation
    Dim objseq As New DAComCon_SeqCreator
    Dim objuna As New TTUnAuthorized
    Dim objdraft As New DAL_Draft
    Dim objAdds As New DAL_Address

    ''' <summary>
    ''' The screen schema and caption XML are read by every parse through FuncGetXMLString and are
    ''' handed on to objBL and objDAL. They are set only through the ScrXmlSchema and ScrXmlCaption
    ''' properties.
    ''' </summary>
    Private _ParentScrId As String
    Private _ParentMnuId As String
    Private _ParentXML As String
    Private _ScrXmlCaption As String
    Private _ScrXmlSchema As String

    ''' <summary>
    ''' These request values are filled by FnAssgnEvToStr at the start of each public call. They
    ''' remain on the instance after the call ends.
    ''' </summary>
    Dim StrMnuId As String
    Dim strCrtdBy As String
    Dim strCrtdDtTime As String
    Dim strlang As String
    Dim strOPRTN As String
    Dim StrOprBrId As String
    Dim strCurrID As String
    Dim strBusnsDt As String
    Dim strScrID As String
    ''' <summary>
    ''' strUnqID is the per-request key built in FnAssgnEvToStr. It is passed to every data-layer
    ''' call and names the connection held by objTxn.
    ''' </summary>
    Dim strUnqID As String
    Dim StrErrMsg As String
    Dim XMLSchema As String
    Dim StrPrdID As String
    Dim StrBrID As String
    Dim StrAcctID As String
    ''' <summary>
    ''' StrConn is assigned only in FnInitPage. Every other method opens its connection with
    ''' whatever value the field holds at that moment.
    ''' </summary>
    Dim StrConn As String
    Dim strCusId As String


    ''' <summary>
    ''' strPKID is read from TBLCONTROLDEF.HDU_PK_ID. It identifies a draft or pending entry when
    ''' fetching (G, U, H) and when saving or deleting drafts (GC, GF).
    ''' </summary>
    Dim strPKID As String
    ''' <summary>
    ''' strScrMnVal is the composite record key "BrID|PrdID|AcctID". For example, BrID "01", PrdID
    ''' "P1" and AcctID "A9" give "01|P1|A9". This key is used for pending entries, address
    ''' ownership under "LCKACCT" and record status calls.
    ''' </summary>
    Dim strScrMnVal As String
    Dim strTblName As String
    Dim StrDispFld As String
    Dim StrtblNm As String
    Dim StrFldNm As String
    Dim StrMsgParam As String
    ''' <summary>
    ''' strtxnflag is "Y" while a transaction begun by FnSetToDB is still open and "N" once it has
    ''' been committed or rolled back. The Finally block of FnSetToDB rolls back when it still reads
    ''' "Y".
    ''' </summary>
    Dim strtxnflag As String

    Dim StrApprove As String
    Dim StrHist As String
    Dim strScrChangXML As String
    Dim SelectedItems As String
    Dim StrChrgId As String
    Dim strscreenxml As String

    ''' <summary>
    ''' ColnEntVar is the event collection produced by each parse. It is passed ByRef to helpers
    ''' that read or change event values such as evOprtnTag or evRecModifiedStatus, and it is
    ''' serialised back into the reply.
    ''' </summary>
    Dim ColnEntVar() As Collection

    Dim colparam As Collection
    Dim colParamName As Collection
    Dim Ds As New DataSet
    Dim DsObj As New DataSet
    Dim DsRtn As New DataSet
    Dim dsAutoGen As New DataSet
    Dim DsBy As New DataSet
    Dim StrRet(2) As String
    Dim StrBLRet(2) As String
    Dim StrUnRet(2) As String
    Dim strPurpose(2) As String
    Dim strLclRet(2) As String
    Dim StrDALRet(2) As String
    Dim StrAppRet(2) As String
    Dim tranmode1 As Boolean
    Dim tranmode2 As Boolean
    Dim StrSelChkLstItems() As String
    Dim inti As Integer

    Dim DRW As DataRow
    Dim dsAddUpd As New DataSet
    Dim dsadd As New DataSet
    Dim dsAddRef As New DataSet
    Dim straddxml As String
    Dim stradd As String
    Dim StringXml As String
    Dim dradd As DataRow
    ''' <summary>
    ''' count, i and j are class-level loop counters shared by the address loops in FnSetToDB and
    ''' FnCallFrmUIEvent.
    ''' </summary>
    Dim count, i, j As Integer
    Dim StrAddRet(2) As String
    Dim strChargeId(2) As String
    Dim dsChrgTmp As New DataSet

#End Region

#Region "Fetch from DB"

    ''' <summary>
    ''' Builds the screen data for the mode in evOprtnTag. N prepares a new record, M loads one for
    ''' modification (from the pending queue if present, otherwise from the master tables), G loads
    ''' a draft, U loads a pending entry, H loads a history row and V loads for viewing. The
    ''' connection opened here is closed in Finally on every exit, including early returns.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim dsPeriod As New DataSet
            Dim intI As Integer
            Dim StrApp(), StrLoc() As String
            Dim StrPerdRet(), StrChrgRet() As String
            Dim dtmDtOpng As Date
            Dim dtmDtExp, dtmDtFrEx As Date

            StrApp = New String(2) {}
            ' FnAssgnEvToStr must run first because it sets strOPRTN, strUnqID, StrMnuId and the
            ' other request values used below. The second parse fills DsRtn, the working copy that
            ' is changed and returned, while Ds keeps the values as they were sent.
            FnAssgnEvToStr(strXml, ColnEntVar, Ds)

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, DsRtn, StrErrMsg, _ScrXmlSchema)
            ' These reads expect table 0 to be the entity table with a first row holding BrID,
            ' PrdID and AcctID. An empty table throws here before any connection is opened.
            StrBrID = DsRtn.Tables(0).Rows(0)("BrID")
            StrPrdID = DsRtn.Tables(0).Rows(0)("PrdID")
            StrAcctID = DsRtn.Tables(0).Rows(0)("AcctID")

            strPKID = DsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

            strTblName = DsRtn.Tables(0).TableName
            strScrMnVal = DsRtn.Tables(0).Rows(0)("BrID") + "|" + DsRtn.Tables(0).Rows(0)("PrdID") + "|" + DsRtn.Tables(0).Rows(0)("AcctID")
            ' The control row carries the record key, menu id and business date back to the
            ' screen, so later calls such as FnSetToDB and FnDeleteFrmDB find them in the XML.
            DsRtn.Tables("TBLCONTROL").Rows(0)("ScrMVal") = strScrMnVal

            DsRtn.Tables("TBLCONTROL").Rows(0)("MnuID") = StrMnuId
            DsRtn.Tables("TBLCONTROL").Rows(0)("BusnsDate") = strBusnsDt
            DsRtn.Tables("LCK_tInstEnt").Rows(0)("CyID") = strCurrID
            tranmode1 = objTxn.FuncCreateConnection(strUnqID, StrConn)

            ' A tag not listed here leaves DsRtn as parsed, and it is returned in slot 1
            ' unchanged.
            Select Case strOPRTN
                Case "N"
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    ' Key validation runs on the serialised DsRtn. A "0" result ends the call at
                    ' once with the validation payload, before any number is generated.
                    StrBLRet = objBL.FnKeyvaldtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, DsRtn, StrErrMsg))
                    If StrBLRet(0) = "0" Then
                        StrRet(0) = StrBLRet(0)
                        StrRet(1) = StrBLRet(1)
                        Return StrRet
                    End If
                    If StrBLRet(0) = "-1" Then

                        ' The account number comes from a sequence. The product supplies the
                        ' auto-generation purpose, FnGetAutoNum takes the next value for that
                        ' purpose and branch, and the result overwrites AcctID. The address is
                        ' then flagged read-only for a new record.
                        strPurpose = objDAL.FunGetAutoGenPurp(strUnqID, StrPrdID)
                        dsAutoGen = objTDll.FnXMLToDS(strPurpose(1), "")
                        DsRtn.Tables("LCK_tInstEnt").Rows(0)("AcctID") = FnGetAutoNum(strUnqID, dsAutoGen.Tables(0).Rows(0)("AutoGenPurp"), StrBrID)
                        DsRtn.Tables("TBLCONTROL").Rows(0)("AddressRdOnly") = "Y"
                        'For getting the period (tenure months) of the product
                        StrPerdRet = objDAL.FnTenure(strUnqID, StrPrdID)
                        ' Tenure is copied only when the lookup returns "-1". Otherwise
                        ' TennureMonths keeps the value that came with the XML.
                        If StrPerdRet(0) = "-1" Then
                            dsPeriod = objTDll.FnXMLToDS(StrPerdRet(1), "")
                            DsRtn.Tables("LCK_tInstEnt").Rows(0)("TennureMonths") = dsPeriod.Tables(0).Rows(0)("LnPeriodMns")
                        End If
                        ' The emptiness test reads Ds, but the arithmetic uses DsRtn, which holds
                        ' the same parsed opening date. The expiry date is the opening date plus
                        ' the tenure in months, less one day, written as dd-MM-yyyy. For example,
                        ' a 12-month tenure that opens on the 15th gives an expiry on the 14th of
                        ' the same month one year later.
                        If Ds.Tables("LCK_tInstEnt").Rows(0)("OpeningDt") <> "" Then
                            dtmDtFrEx = DateAdd(DateInterval.Month, DsRtn.Tables("LCK_tInstEnt").Rows(0)("TennureMonths"), (DsRtn.Tables("LCK_tInstEnt").Rows(0)("OpeningDt")))
                            dtmDtExp = DateAdd(DateInterval.Day, -1, dtmDtFrEx)
                            DsRtn.Tables("LCK_tInstEnt").Rows(0)("ExpiryDt") = dtmDtExp.ToString("dd-MM-yyyy")
                        End If

                        strChargeId = objDAL.FnFetchChrgeID(strUnqID, StrPrdID)
                        If strChargeId(0) = "-1" Then
                            dsChrgTmp = objTDll.FnXMLToDS(strChargeId(1), "")
                            ' This loop builds a pipe-separated list of the product's charge ids
                            ' and appends it to the ChargeId value already in the row. Every id
                            ' except the last gets a trailing "|". For example, rows C1, C2 and C3
                            ' add "C1|C2|C3", and a single row C1 adds "C1".
                            For inti = 0 To dsChrgTmp.Tables(0).Rows.Count - 1
                                If dsChrgTmp.Tables(0).Rows.Count - 1 = inti Or dsChrgTmp.Tables(0).Rows.Count = 1 Then
                                    DsRtn.Tables("LON_tAcctCharges").Rows(0)("ChargeId") = DsRtn.Tables("LON_tAcctCharges").Rows(0)("ChargeId") + dsChrgTmp.Tables(0).Rows(inti)("ChargeId")
                                Else
                                    DsRtn.Tables("LON_tAcctCharges").Rows(0)("ChargeId") = DsRtn.Tables("LON_tAcctCharges").Rows(0)("ChargeId") + (dsChrgTmp.Tables(0).Rows(inti)("ChargeId") + "|")
                                End If
                            Next
                        End If

                        StrRet(0) = "-1"
                    End If

                Case "M"
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    ' Modify mode validates the key first and returns "0" with the validation
                    ' payload on failure.
                    StrBLRet = objBL.FnKeyvaldtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, DsRtn, StrErrMsg))
                    If StrBLRet(0) = "0" Then
                        strLclRet(1) = StrBLRet(1)
                        strLclRet(0) = "0"
                        Return strLclRet
                    End If

                    If StrBLRet(0) = "-1" Then
                        ' FnChkExists is checked next. Its "0" result is returned to the caller as
                        ' status "1", which keeps it apart from a validation failure.
                        strLclRet = objBL.FnChkExists(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, DsRtn, StrErrMsg))
                        If strLclRet(0) = "0" Then
                            strLclRet(0) = "1"
                            Return strLclRet
                        End If
                        If strLclRet(0) = "-1" Then
                            Dim dsUnAuthFrmDB As New DataSet
                            Dim dsUnAuth As New DataSet
                            Dim dsRecStatus As New DataSet
                            ' A pending change for this key is looked for first. A result of "6"
                            ' adds message P010 and returns status "0" with the parsed data
                            ' unchanged.
                            strLclRet = objuna.FnFetchFrmUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)
                            If strLclRet(0) = "6" Then
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", objTDll.FNReadResource("P010", strlang, "MSG"), "")
                                StrRet(0) = "0"
                            ElseIf strLclRet(0) <> "0" Then
                                ' A pending entry stores the whole screen XML in the first cell of
                                ' its first row. That XML replaces DsRtn, so the user sees the
                                ' pending version rather than the master record.
                                dsUnAuth = objTDll.FnXMLToDS(strLclRet(1), "")
                                DsRtn = objTDll.FnXMLToDS(dsUnAuth.Tables(0).Rows(0)(0), "")
                                '''' Reject Record Status ********
                                ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, strScrMnVal, ColnEntVar, strOPRTN, StrOprBrId, "N", "N")

                                ' The record status, last modifier and last modified date are
                                ' written into the event collection, so the screen can show who
                                ' last changed the record and whether it is waiting for edit.
                                StrDALRet = objDAL.FnFetchRecStatus(strUnqID, StrBrID, StrPrdID, StrAcctID)
                                If StrDALRet(0) = "-1" Then
                                    dsRecStatus = objTDll.FnXMLToDS(StrDALRet(1), "")
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsRecStatus.Tables(0).Rows(0)("SendToEdit"))
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsRecStatus.Tables(0).Rows(0)("LstModBy"))
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsRecStatus.Tables(0).Rows(0)("LstModDt"))
                                End If
                                StrRet(0) = "-1"
                            Else
                                Dim dsRecStatusDB As New DataSet
                                Dim dsAppFrmDB As New DataSet
                                Dim dtInstEnt As DataTable
                                Dim dtCusMst As DataTable
                                Dim dtCharges As DataTable
                                ' With no pending entry, the record is read from the master
                                ' tables. An empty result adds message V017 and returns status
                                ' "0".
                                dsAppFrmDB = objTDll.FnXMLToDS(objDAL.Fn_LCK_sSelAcctDetl(strUnqID, StrBrID, StrPrdID, StrAcctID), "")
                                If dsAppFrmDB.Tables.Count > 0 Then
                                    ' Each table is copied because a DataTable can belong to only
                                    ' one DataSet. The old table is removed first, and
                                    ' DataTableCollection.Remove throws when DsRtn lacks a table
                                    ' of that name, so the screen schema must define LCK_tInstEnt
                                    ' and CUS_tCusMst.
                                    dtInstEnt = dsAppFrmDB.Tables("LCK_tInstEnt").Copy()
                                    DsRtn.Tables.Remove("LCK_tInstEnt")
                                    DsRtn.Tables.Add(dtInstEnt)
                                    strCusId = DsRtn.Tables("LCK_tInstEnt").Rows(0)("CusId")

                                    dtCusMst = dsAppFrmDB.Tables("CUS_tCusMst").Copy()
                                    DsRtn.Tables.Remove("CUS_tCusMst")
                                    DsRtn.Tables.Add(dtCusMst)

                                    ' Charges are replaced only when the database returned charge
                                    ' rows. Otherwise the charge table from the screen XML stays
                                    ' in place.
                                    If dsAppFrmDB.Tables.Contains("LON_tAcctCharges") Then
                                        If dsAppFrmDB.Tables("LON_tAcctCharges").Rows.Count > 0 Then
                                            dtCharges = dsAppFrmDB.Tables("LON_tAcctCharges").Copy()
                                            DsRtn.Tables.Remove("LON_tAcctCharges")
                                            DsRtn.Tables.Add(dtCharges)
                                        End If
                                    End If


                                    ' The address source follows AcctLevelAdd. "N" reads the
                                    ' customer's address by CusId under "CUS", and any other value
                                    ' reads the account's own address by strScrMnVal under
                                    ' "LCKACCT".
                                    If DsRtn.Tables("LCK_tInstEnt").Rows(0)("AcctLevelAdd") = "N" Then
                                        strLclRet = objAdds.FuncFetchAddDetail(strUnqID, strCusId, "CUS", "")
                                    Else
                                        strLclRet = objAdds.FuncFetchAddDetail(strUnqID, strScrMnVal, "LCKACCT", "")
                                    End If

                                    If strLclRet(0) = "-1" Then
                                        Dim ADD As Data.DataTable
                                        Dim DrAdd As DataRow
                                        Dim dsFrmAdd As New DataSet
                                        dsFrmAdd = objTDll.FnXMLToDS(strLclRet(1), "")
                                        ' The fetched address XML is packed into a one-row table
                                        ' with Address and AddressHdn holding the same
                                        ' attribute-format string. This table is named
                                        ' SAM_tAddDetl and takes the place of the screen's address
                                        ' table.
                                        ADD = New DataTable
                                        ADD.Columns.Add("Address", Type.GetType("System.String"))
                                        DrAdd = ADD.NewRow()
                                        ADD.Rows.Add(DrAdd)
                                        ADD.Rows(0)("Address") = objTDll.FnXMLInAttrFrmt(dsFrmAdd)
                                        ADD.Columns.Add("AddressHdn", Type.GetType("System.String"))
                                        ADD.Rows(0)("AddressHdn") = objTDll.FnXMLInAttrFrmt(dsFrmAdd)
                                        ADD.TableName = "SAM_tAddDetl"
                                        ' Contains is checked here, so a screen without an address
                                        ' table still receives one.
                                        If DsRtn.Tables.Contains("SAM_tAddDetl") Then
                                            DsRtn.Tables.Remove("SAM_tAddDetl")
                                        End If
                                        DsRtn.Tables.Add(ADD)
                                    End If
                                    ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, strScrMnVal, ColnEntVar, strOPRTN, StrOprBrId, "Y", "N")
                                    StrDALRet = objDAL.FnFetchRecStatus(strUnqID, StrBrID, StrPrdID, StrAcctID)
                                    If StrDALRet(0) = "-1" Then
                                        dsRecStatus = objTDll.FnXMLToDS(StrDALRet(1), "")
                                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsRecStatus.Tables(0).Rows(0)("SendToEdit"))
                                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsRecStatus.Tables(0).Rows(0)("LstModBy"))
                                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsRecStatus.Tables(0).Rows(0)("LstModDt"))
                                    End If
                                    StrRet(0) = "-1"
                                Else
                                    StrRet(0) = "0"
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "PROCESS", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                                End If
                            End If
                        End If
                    End If


                ' Draft mode reads the draft saved under strPKID. The status is "-1" whether or
                ' not a draft row came back.
                Case "G"
                    'get from Draft
                    Dim ds As New DataSet
                    strLclRet = objdraft.FnGetDraft(strUnqID, strPKID)
                    ds = objTDll.FnXMLToDS(strLclRet(1), "")

                    ' When the draft table is empty, DsRtn keeps the parsed request data.
                    If ds.Tables(0).Rows.Count > 0 Then
                        ds = objTDll.FnXMLToDS(ds.Tables(0).Rows(0)(0), "")
                        DsRtn = ds.Copy()
                        ' The primary key is written back into the loaded draft, so a later GC or
                        ' GF save deletes or updates this same draft.
                        DsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                    End If
                    StrRet(0) = "-1"

                Case "U"
                    Dim dsUna As New DataSet
                    ' FnGETUnAuth's status is not tested. Its payload must hold at least one row,
                    ' whose first cell is the screen XML that replaces DsRtn.
                    strLclRet = objuna.FnGETUnAuth(strUnqID, strPKID)
                    dsUna = objTDll.FnXMLToDS(strLclRet(1), "")
                    DsRtn = objTDll.FnXMLToDS(dsUna.Tables(0).Rows(0)(0), "")
                    DsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID

                    '''' Reject Record Status ********
                    ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, strScrMnVal, ColnEntVar, strOPRTN, StrOprBrId, "N", "N")
                    Dim dsRecStatus As New DataSet
                    StrDALRet = objDAL.FnFetchRecStatus(strUnqID, StrBrID, StrPrdID, StrAcctID)

                    If StrDALRet(0) = "-1" Then
                        dsRecStatus = objTDll.FnXMLToDS(StrDALRet(1), "")
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsRecStatus.Tables(0).Rows(0)("SendToEdit"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsRecStatus.Tables(0).Rows(0)("LstModBy"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsRecStatus.Tables(0).Rows(0)("LstModDt"))
                    End If
                    StrRet(0) = "-1"

                ' History mode loads the row keyed by strPKID. When no tables come back, DsRtn is
                ' returned as parsed and StrRet(0) is not set in this branch.
                Case "H"
                    Dim dsDBGrid As New DataSet
                    Dim dsRecStatus As New DataSet
                    dsDBGrid = objDAL.FN_LCK_sSelAcctInst_H(strUnqID, strPKID)
                    If dsDBGrid.Tables.Count > 0 Then
                        Dim ds As New DataTable
                        Dim dtCusMst As DataTable
                        Dim dtCharges As DataTable
                        ds = dsDBGrid.Tables("LCK_tInstEnt").Copy()
                        DsRtn.Tables.Remove("LCK_tInstEnt")
                        DsRtn.Tables.Add(ds)

                        dtCusMst = dsDBGrid.Tables("CUS_tCusMst").Copy()
                        DsRtn.Tables.Remove("CUS_tCusMst")
                        DsRtn.Tables.Add(dtCusMst)

                        If dsDBGrid.Tables.Contains("LON_tAcctCharges") Then
                            If dsDBGrid.Tables("LON_tAcctCharges").Rows.Count > 0 Then
                                dtCharges = dsDBGrid.Tables("LON_tAcctCharges").Copy()
                                DsRtn.Tables.Remove("LON_tAcctCharges")
                                DsRtn.Tables.Add(dtCharges)
                            End If
                        End If

                        If DsRtn.Tables("LCK_tInstEnt").Rows(0)("AcctLevelAdd") = "N" Then
                            ' History mode reads customer addresses through the _H variant, while
                            ' account-level addresses use the same lookup as modify mode.
                            StrApp = objAdds.FuncFetchAddDetail_H(strUnqID, DsRtn.Tables("LCK_tInstEnt").Rows(0)("CusID"), "CUS", "")
                        Else
                            StrApp = objAdds.FuncFetchAddDetail(strUnqID, strScrMnVal, "LCKACCT", "")
                        End If


                        If StrApp(0) = "-1" Then
                            Dim ADD As Data.DataTable
                            Dim DrAdd As DataRow
                            dsRecStatus = New DataSet
                            dsRecStatus = objTDll.FnXMLToDS(StrApp(1), "")
                            ADD = New Data.DataTable
                            ADD.Columns.Add("Address", Type.GetType("System.String"))
                            DrAdd = ADD.NewRow()
                            ADD.Rows.Add(DrAdd)
                            ADD.Rows(0)("Address") = objTDll.FnXMLInAttrFrmt(dsRecStatus)
                            ADD.TableName = "SAM_tAddDetl"
                            ADD.Columns.Add("AddressHdn", Type.GetType("System.String"))
                            ADD.Rows(0)("AddressHdn") = objTDll.FnXMLInAttrFrmt(dsRecStatus)
                            ' Unlike the modify branch, this Remove runs without a Contains check,
                            ' so DsRtn must already hold SAM_tAddDetl.
                            DsRtn.Tables.Remove("SAM_tAddDetl")
                            DsRtn.Tables.Add(ADD)
                        End If
                        ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, strScrMnVal, ColnEntVar, strOPRTN, StrOprBrId, "Y", "N")
                        Dim dsAppRecStatus As New DataSet
                        StrDALRet = objDAL.FnFetchRecStatus(strUnqID, StrBrID, StrPrdID, StrAcctID)

                        If StrDALRet(0) = "-1" Then
                            dsAppRecStatus = objTDll.FnXMLToDS(StrDALRet(1), "")
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsAppRecStatus.Tables(0).Rows(0)("SendToEdit"))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsAppRecStatus.Tables(0).Rows(0)("LstModBy"))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsAppRecStatus.Tables(0).Rows(0)("LstModDt"))
                        End If
                        StrRet(0) = "-1"
                    End If

                Case "V"
                    Dim dsFrmDBGrid As New DataSet
                    Dim dsRecStatus As New DataSet
                    'Validation Zone added as in create mode
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    StrBLRet = objBL.FnKeyvaldtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, Ds, StrErrMsg))

                    If StrBLRet(0) = "0" Then
                        strLclRet(0) = StrBLRet(0)
                        strLclRet(1) = StrBLRet(1)
                        ' On a failed validation the array from objBL is returned directly.
                        Return StrBLRet
                    End If

                    If StrBLRet(0) = "-1" Then
                        strLclRet = objBL.FnChkExists(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, Ds, StrErrMsg))
                        If strLclRet(0) = "0" Then
                            strLclRet(0) = "1"
                            Return strLclRet
                        End If

                        dsFrmDBGrid = objTDll.FnXMLToDS(objDAL.Fn_LCK_sSelAcctDetl(strUnqID, StrBrID, StrPrdID, StrAcctID), "")
                        ' An empty result from the master tables adds message P019 and returns
                        ' status "0".
                        If dsFrmDBGrid.Tables.Count > 0 Then

                            Dim dsnt As Data.DataTable
                            Dim dtCusMst As DataTable
                            Dim dtCharges As DataTable
                            dsnt = dsFrmDBGrid.Tables("LCK_tInstEnt").Copy()
                            DsRtn.Tables.Remove("LCK_tInstEnt")
                            DsRtn.Tables.Add(dsnt)

                            dtCusMst = dsFrmDBGrid.Tables("CUS_tCusMst").Copy()
                            DsRtn.Tables.Remove("CUS_tCusMst")
                            DsRtn.Tables.Add(dtCusMst)

                            If dsFrmDBGrid.Tables.Contains("LON_tAcctCharges") Then
                                If dsFrmDBGrid.Tables("LON_tAcctCharges").Rows.Count > 0 Then
                                    dtCharges = dsFrmDBGrid.Tables("LON_tAcctCharges").Copy()
                                    DsRtn.Tables.Remove("LON_tAcctCharges")
                                    DsRtn.Tables.Add(dtCharges)
                                End If
                            End If

                            If DsRtn.Tables("LCK_tInstEnt").Rows(0)("AcctLevelAdd") = "N" Then
                                ' View mode uses FuncViewAddDetail, and the replacement address
                                ' table holds only an ADDRESS column, with no hidden copy.
                                StrApp = objAdds.FuncViewAddDetail(strUnqID, DsRtn.Tables("LCK_tInstEnt").Rows(0)("CusID"), "CUS", "")
                            Else
                                StrApp = objAdds.FuncViewAddDetail(strUnqID, strScrMnVal, "LCKACCT", "")
                            End If


                            If StrApp(0) = "-1" Then
                                Dim ds As Data.DataTable
                                Dim dr As DataRow
                                dsRecStatus = New DataSet
                                dsRecStatus = objTDll.FnXMLToDS(StrApp(1), "")
                                ds = New Data.DataTable
                                ds.Columns.Add("ADDRESS", Type.GetType("System.String"))
                                dr = ds.NewRow()
                                ds.Rows.Add(dr)
                                ds.Rows(0)("ADDRESS") = objTDll.FnXMLInAttrFrmt(dsRecStatus)
                                ds.TableName = "SAM_tAddDetl"
                                DsRtn.Tables.Remove("SAM_tAddDetl")
                                DsRtn.Tables.Add(ds)
                            End If


                            ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, strScrMnVal, ColnEntVar, strOPRTN, StrOprBrId, "Y", "N")
                            Dim dsForRecStatus As New DataSet
                            StrDALRet = objDAL.FnFetchRecStatus(strUnqID, StrBrID, StrPrdID, StrAcctID)
                            If StrDALRet(0) = "-1" Then
                                dsForRecStatus = objTDll.FnXMLToDS(StrDALRet(1), "")
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsForRecStatus.Tables(0).Rows(0)("SendToEdit"))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsForRecStatus.Tables(0).Rows(0)("LstModBy"))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsForRecStatus.Tables(0).Rows(0)("LstModDt"))
                            End If
                            StrRet(0) = "-1"
                        Else
                            StrRet(0) = "0"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"), "")
                        End If
                    End If
            End Select
            ' The merged messages and the current DsRtn are serialised into slot 1 for every
            ' branch that reaches this line. Early returns above skip this line.
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DsRtn, StrErrMsg)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region

#Region "Assign Values To Dataset"
    ''' <summary>
    ''' Parses the request XML into the ColnEntVar field and the given dataset, then copies the
    ''' event values into the class fields. It writes to ColnEntVar directly, and each caller passes
    ''' that same field as Coln.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, DS, StrErrMsg, _ScrXmlSchema)
            StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strBusnsDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strCurrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrCyId")

            ' The request key is user id, menu id and timestamp joined, with all spaces then
            ' removed. For example, "U1", "M5" and "12 30" give "U1M51230". Two requests from the
            ' same user and menu with the same timestamp would share one key.
            strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
            strUnqID = Replace(strUnqID, " ", "")

        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "InitPage"

    ''' <summary>
    ''' Prepares a blank screen: it sets branch and opening-date defaults and looks up the product
    ''' tied to the menu. It is also the only method that loads StrConn, which later calls on this
    ''' instance depend on.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim StrAdd(2) As String
            FnAssgnEvToStr(strXml, ColnEntVar, Ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, Ds, StrErrMsg, _ScrXmlSchema)
            ' The branch comes from the user's branch event value, and the opening date and
            ' business date both come from evBusnsDt.
            Ds.Tables("LCK_tInstEnt").Rows(0)("BrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            Ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            Ds.Tables("LCK_tInstEnt").Rows(0)("OpeningDt") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            Ds.Tables("TBLCONTROL").Rows(0)("BusnsDate") = Ds.Tables("LCK_tInstEnt").Rows(0)("OpeningDt")

            StrConn = objBbkConfig.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, StrConn)
            StrAdd = objDAL.FnGetPrdID(strUnqID, StrMnuId)
            ' The product id is looked up from the menu. The lookup must return at least one row,
            ' or indexing the first row throws.
            Ds.Tables("LCK_tInstEnt").Rows(0)("PrdID") = objTDll.FnXMLToDS(StrAdd(1), "").Tables(0).Rows(0)("PrdID")
            StrRet(0) = "-1"
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, Ds, StrErrMsg)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region

#Region "SetToDB"

    ''' <summary>
    ''' Writes the record for the tag in evOprtnTag. NC/GC create, MC modifies, NF/GF save a draft,
    ''' A approves a pending change and R rejects one. Each branch that writes runs inside a
    ''' snapshot transaction, and a failure in any of its steps rolls back all of them.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
        Dim strMsgCode As String

        Try
            Dim strCommit, strApp, strRec, dEdit As String
            Dim strChrgFlg, strAppFlg As String
            Dim intj, intk As Integer
            Dim StrRejRet() As String
            Dim strResultStatus As String
            ' strResultStatus starts at "-1" and is set to "0" by any step that does not return
            ' "-1". It decides commit or rollback and which message is shown.
            strResultStatus = "-1"
            dsadd = New DataSet

            FnAssgnEvToStr(strXml, ColnEntVar, Ds)

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, DsRtn, StrErrMsg, _ScrXmlSchema)
            StrBrID = DsRtn.Tables(0).Rows(0)("BrID")
            StrPrdID = DsRtn.Tables(0).Rows(0)("PrdID")

            strPKID = DsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

            strTblName = DsRtn.Tables(0).TableName
            strScrMnVal = DsRtn.Tables(0).Rows(0)("BrID") + "|" + DsRtn.Tables(0).Rows(0)("PrdID") + "|" + DsRtn.Tables(0).Rows(0)("AcctID")
            ' The account name is kept as the display text passed to the pending queue and to
            ' drafts.
            StrDispFld = DsRtn.Tables(0).Rows(0)("AcctName")

            DsRtn.Tables("TBLCONTROL").Rows(0)("ScrMVal") = strScrMnVal
            DsRtn.Tables("TBLCONTROL").Rows(0)("MnuID") = StrMnuId
            DsRtn.Tables("TBLCONTROL").Rows(0)("BusnsDate") = strBusnsDt
            DsRtn.Tables("LCK_tInstEnt").Rows(0)("CyID") = strCurrID

            tranmode1 = objTxn.FuncCreateConnection(strUnqID, StrConn)
            Select Case strOPRTN
                Case "NC", "GC"
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    ' Validation runs before the transaction begins, so a failed check returns
                    ' without any transaction to undo.
                    StrBLRet = objBL.FnKeyvaldtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, DsRtn, StrErrMsg))
                    If StrBLRet(0) = "0" Then
                        Return StrBLRet
                    End If
                    tranmode2 = objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.TranSnapShot)

                    strPurpose = objDAL.FunGetAutoGenPurp(strUnqID, StrPrdID)
                    dsAutoGen = objTDll.FnXMLToDS(strPurpose(1), "")
                    ' FuncGenCodeChk confirms the number the screen holds against the sequence and
                    ' may hand back a different one. For example, if the screen holds "A9" and the
                    ' sequence reports it changed to "A10", the record is saved as "A10".
                    StrAcctID = FuncGenCodeChk(strUnqID, (DsRtn.Tables("LCK_tInstEnt").Rows(0)("AcctID")), dsAutoGen.Tables(0).Rows(0)("AutoGenPurp"), StrBrID)
                    ' When the number changed, the key string is rebuilt from the new AcctID, and
                    ' message P010 reports the number actually used.
                    If (DsRtn.Tables("LCK_tInstEnt").Rows(0)("AcctID")) <> StrAcctID Then
                        DsRtn.Tables("LCK_tInstEnt").Rows(0)("AcctID") = StrAcctID
                        strScrMnVal = DsRtn.Tables("LCK_tInstEnt").Rows(0)("BrID") + "|"
                        strScrMnVal = strScrMnVal + DsRtn.Tables("LCK_tInstEnt").Rows(0)("PrdID") + "|"
                        strScrMnVal = strScrMnVal + DsRtn.Tables("LCK_tInstEnt").Rows(0)("AcctID")
                        StrtblNm = "LCK_tInstEnt"
                        StrFldNm = "AcctID"
                        StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                        StrMsgParam = clsXMLMessage.FnAssgnMsgParam(StrMsgParam & "|" & StrMsgParam, objTDll.FNReadResource("P010", strlang, "MSG"))
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "Process", StrMsgParam & " : " & StrAcctID, "")
                        ' StrRet(0) set here is overwritten by the outcome code further down, so
                        ' only the P010 message survives.
                        strLclRet(1) = StrErrMsg
                        StrRet(0) = "0"
                    End If

                    ' FnChkApprv decides the path. "0" saves the record as approved by "AUTO". Any
                    ' other result saves it unapproved and also queues a copy of the screen
                    ' through FnInsertUnAuth.
                    strLclRet = objuna.FnChkApprv(strUnqID, StrMnuId)
                    strtxnflag = "Y"

                    If strLclRet(0) = "0" Then
                        StrApprove = "0"
                        ' FnAssignToDS writes only into columns the table lacks, so any approval
                        ' or creation value already in the screen XML is kept.
                        FnAssignToDS(DsRtn, "LstApprvdDt", strCrtdDtTime, "LCK_tInstEnt")
                        FnAssignToDS(DsRtn, "LstApprvdBy", "AUTO", "LCK_tInstEnt")
                        FnAssignToDS(DsRtn, "SendToEdit", "N", "LCK_tInstEnt")
                        FnAssignToDS(DsRtn, "Approve", "Y", "LCK_tInstEnt")
                        FnAssignToDS(DsRtn, "CrtdDt", strCrtdDtTime, "LCK_tInstEnt")
                        FnAssignToDS(DsRtn, "CrtdBy", strCrtdBy, "LCK_tInstEnt")
                        FnAssignToDS(DsRtn, "Reject", "N", "LCK_tInstEnt")

                        ' Charge rows are stamped only when ChargeId is non-empty. Row 0 of
                        ' LON_tAcctCharges must exist, or this read throws.
                        SelectedItems = DsRtn.Tables("LON_tAcctCharges").Rows(0)("ChargeId")
                        If SelectedItems <> "" Then
                            FnAssignToDS(DsRtn, "ChargeId", SelectedItems, "LON_tAcctCharges")
                            FnAssignToDS(DsRtn, "LstApprvdDt", strCrtdDtTime, "LON_tAcctCharges")
                            FnAssignToDS(DsRtn, "LstApprvdBy", "AUTO", "LON_tAcctCharges")
                            FnAssignToDS(DsRtn, "SendToEdit", "N", "LON_tAcctCharges")
                            FnAssignToDS(DsRtn, "Approve", "Y", "LON_tAcctCharges")
                            FnAssignToDS(DsRtn, "CrtdDt", strCrtdDtTime, "LON_tAcctCharges")
                            FnAssignToDS(DsRtn, "CrtdBy", strCrtdBy, "LON_tAcctCharges")
                            FnAssignToDS(DsRtn, "Reject", "N", "LON_tAcctCharges")
                        End If

                        ' StrHist is "Y" on the auto-approved path and "N" on the queued path. It
                        ' is passed to the insert in the slot after the XML.
                        StrHist = "Y"
                        StrDALRet = objDAL.Func_LCK_sINSCtrlAcctMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, DsRtn, StrErrMsg), StrHist, AllowOverride, strOPRTN)
                        If StrDALRet(0) <> "-1" Then
                            strResultStatus = "0"
                        End If

                    Else
                        StrApprove = "1"
                        FnAssignToDS(DsRtn, "LstApprvdDt", "", "LCK_tInstEnt")
                        FnAssignToDS(DsRtn, "LstApprvdBy", "", "LCK_tInstEnt")
                        FnAssignToDS(DsRtn, "SendToEdit", "Y", "LCK_tInstEnt")
                        FnAssignToDS(DsRtn, "Approve", "N", "LCK_tInstEnt")
                        FnAssignToDS(DsRtn, "CrtdDt", strCrtdDtTime, "LCK_tInstEnt")
                        FnAssignToDS(DsRtn, "CrtdBy", strCrtdBy, "LCK_tInstEnt")
                        FnAssignToDS(DsRtn, "Reject", "N", "LCK_tInstEnt")
                        StrHist = "N"
                        SelectedItems = DsRtn.Tables("LON_tAcctCharges").Rows(0)("ChargeId")
                        If SelectedItems <> "" Then
                            FnAssignToDS(DsRtn, "LstApprvdDt", "", "LON_tAcctCharges")
                            FnAssignToDS(DsRtn, "LstApprvdBy", "", "LON_tAcctCharges")
                            FnAssignToDS(DsRtn, "SendToEdit", "Y", "LON_tAcctCharges")
                            FnAssignToDS(DsRtn, "Approve", "N", "LON_tAcctCharges")
                            FnAssignToDS(DsRtn, "CrtdDt", strCrtdDtTime, "LON_tAcctCharges")
                            FnAssignToDS(DsRtn, "CrtdBy", strCrtdBy, "LON_tAcctCharges")
                            FnAssignToDS(DsRtn, "Reject", "N", "LON_tAcctCharges")
                        End If

                        StrDALRet = objDAL.Func_LCK_sINSCtrlAcctMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, DsRtn, StrErrMsg), StrHist, AllowOverride, strOPRTN)
                        If StrDALRet(0) <> "-1" Then
                            strResultStatus = "0"
                        End If
                    End If
                    If strResultStatus = "-1" Then
                        ' Addresses are saved only when the account keeps its own address
                        ' (AcctLevelAdd "Y") and every earlier step succeeded.
                        If DsRtn.Tables("LCK_tInstEnt").Rows(0)("AcctLevelAdd") = "Y" Then
                            dsAddUpd = DsRtn.Copy()
                            ' The first cell of SAM_tAddDetl holds the address list as XML. An
                            ' empty string means nothing is saved.
                            straddxml = DsRtn.Tables("SAM_tAddDetl").Rows(0)(0)
                            If straddxml <> "" Then
                                ' The XML is changed from attribute to element form and parsed
                                ' again, so each address becomes one row of an ordinary table that
                                ' the loop below can copy column by column.
                                dsAddRef = objTDll.FnXMLToDS(straddxml, "")
                                straddxml = objTDll.FnXMLInEltFrmt(dsAddRef)
                                dsAddRef = objTDll.FnXMLToDS(straddxml, "")
                                dsadd.Tables.Add("ITEMDET")
                                dradd = dsadd.Tables("ITEMDET").NewRow
                                dsadd.Tables("ITEMDET").Rows.Add(dradd)
                                stradd = ""
                                ' A single ITEMDET row is reused for every address. Its columns
                                ' are added only on the first pass, each pass overwrites that row
                                ' with the next address, and each pass is serialised as its own
                                ' fragment. dsadd is made anew at each save, so it holds no
                                ' ITEMDET table before this one.
                                For count = 0 To dsAddRef.Tables(0).Rows.Count - 1
                                    For j = 0 To dsAddRef.Tables(0).Columns.Count - 1
                                        If count = 0 Then
                                            dsadd.Tables("ITEMDET").Columns.Add(dsAddRef.Tables(0).Columns(j).ColumnName)
                                        End If
                                        dsadd.Tables("ITEMDET").Rows(0).Item(j) = dsAddRef.Tables(0).Rows(count).Item(j)
                                    Next
                                    straddxml = objTDll.FnXMLInAttrFrmt(dsadd)
                                    StringXml = FnAssignAddsToDS("LCKACCT", strScrMnVal, "1", straddxml, strCrtdDtTime, strCrtdBy, strOPRTN)
                                    stradd = stradd + StringXml
                                Next

                                ' Each fragment arrives wrapped in its own NewDataSet element. All
                                ' wrappers are stripped and one is put back around the whole. For
                                ' example, "<NewDataSet>A</NewDataSet><NewDataSet>B</NewDataSet>"
                                ' becomes "<NewDataSet>AB</NewDataSet>".
                                stradd = Replace(stradd, "<NewDataSet>", "")
                                stradd = Replace(stradd, "</NewDataSet>", "")
                                stradd = "<NewDataSet>" + stradd + "</NewDataSet>"

                                StrAddRet = objAdds.FuncSetToDB(strUnqID, stradd, "N", "")
                                If StrAddRet(0) <> "-1" Then
                                    strResultStatus = "0"
                                End If
                                ' After saving, address rows marked "I" are switched to "U" in the
                                ' copy kept on the screen. The queued screen copy then holds them
                                ' as existing addresses.
                                If stradd <> "" Then
                                    dsAddUpd = objTDll.FnXMLToDS(stradd, "")
                                    dsAddUpd.Tables(0).TableName = "ITEMDET"
                                    For i = 0 To dsAddUpd.Tables("ITEMDET").Rows.Count - 1
                                        If dsAddUpd.Tables("ITEMDET").Rows(i)("STATUS") = "I" Then
                                            dsAddUpd.Tables("ITEMDET").Rows(i)("STATUS") = "U"
                                        End If
                                    Next
                                    stradd = objTDll.FnXMLInAttrFrmt(dsAddUpd)
                                End If
                                DsRtn.Tables("SAM_tAddDetl").Rows(0)("ADDRESS") = stradd
                            End If
                        End If
                    End If
                    ' On the queued path, the full DsRtn, including the rewritten address XML, is
                    ' stored as the pending entry.
                    If StrApprove = "1" Then
                        strScrChangXML = objTDll.FnDSToXML(DsRtn)
                        StrRet = objuna.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strCrtdBy, strCrtdDtTime, strScrChangXML)
                        If StrRet(0) <> "-1" Then
                            strResultStatus = "0"
                        End If
                    End If

                    ' Saving from a draft removes the draft in the same transaction, so draft and
                    ' record stay consistent.
                    If strOPRTN = "GC" Then ''When draft else part
                        StrRet = objdraft.FnDeleteDraft(strUnqID, strPKID)
                        If StrRet(0) <> "-1" Then
                            strResultStatus = "0"
                        End If
                    End If

                    ' The message reflects the path taken: P020 when auto-approved, P006 when
                    ' queued, and E001 when any step failed.
                    If strResultStatus = "-1" Then
                        If StrApprove = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P020", "PROCESS", objTDll.FNReadResource("P020", strlang, "MSG"), "")
                            StrRet(0) = "-1"
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                            StrRet(0) = "-1"
                        End If
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        StrRet(0) = "0"
                    End If
                    ' This is the single commit point for NC/GC. strResultStatus starts at "-1",
                    ' and any step whose result is not "-1" sets it to "0". The master row,
                    ' addresses, unauthorised entry and draft delete are therefore all kept or all
                    ' rolled back together.
                    If strResultStatus = "-1" Then
                        objTxn.FuncCommitTransaction(strUnqID)
                        strtxnflag = "N"
                    Else
                        objTxn.FuncRollbackTransaction(strUnqID)
                        strtxnflag = "N"
                    End If

                ' Modify-and-commit. Key validation runs first, then FnChkApprv chooses between
                ' updating the master row at once and routing the change through the pending
                ' queue.
                Case "MC"

                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    StrBLRet = objBL.FnKeyvaldtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, DsRtn, StrErrMsg))
                    If StrBLRet(0) = "0" Then
                        Return StrBLRet
                    End If

                    StrAppRet = objuna.FnChkApprv(strUnqID, StrMnuId)
                    tranmode2 = objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.TranSnapShot)
                    strtxnflag = "Y"

                    ' On the auto path the master row is updated directly with commit flag "Y" and
                    ' approval flag "N", and it is stamped with the modifier and time.
                    If StrAppRet(0) = "0" Then
                        strCommit = "Y"
                        strApp = "N"
                        FnAssignToDS(DsRtn, "LSTMODDT", strCrtdDtTime, "LCK_tInstEnt")
                        FnAssignToDS(DsRtn, "LSTMODBY", strCrtdBy, "LCK_tInstEnt")


                        SelectedItems = DsRtn.Tables("LON_tAcctCharges").Rows(0)("ChargeId")
                        If SelectedItems <> "" Then
                            ' On this path charge rows receive an empty modification date and the
                            ' modifier "Auto".
                            FnAssignToDS(DsRtn, "LSTMODDT", "", "LON_tAcctCharges")
                            FnAssignToDS(DsRtn, "LSTMODBY", "Auto", "LON_tAcctCharges")
                        End If


                        strLclRet = objDAL.FN_LCK_sUPDCtrlAcctMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, DsRtn, StrErrMsg), AllowOverride, strCommit, strApp, strOPRTN, "")
                        If strLclRet(0) <> "-1" Then
                            strResultStatus = "0"
                        End If
                        ' On the auto path every address row is resent, with flag "Y" passed to
                        ' FuncSetToDB, where the create paths pass "N".
                        If DsRtn.Tables("LCK_tInstEnt").Rows(0)("AcctLevelAdd") = "Y" Then
                            dsAddUpd = DsRtn.Copy()
                            straddxml = dsAddUpd.Tables("SAM_tAddDetl").Rows(0)(0)
                            dsAddRef = objTDll.FnXMLToDS(straddxml, "")
                            straddxml = objTDll.FnXMLInEltFrmt(dsAddRef)
                            dsAddRef = objTDll.FnXMLToDS(straddxml, "")
                            dsadd.Tables.Add("ITEMDET")
                            dradd = dsadd.Tables("ITEMDET").NewRow
                            dsadd.Tables("ITEMDET").Rows.Add(dradd)
                            stradd = ""
                            For count = 0 To dsAddRef.Tables(0).Rows.Count - 1
                                For j = 0 To dsAddRef.Tables(0).Columns.Count - 1
                                    If count = 0 Then
                                        dsadd.Tables("ITEMDET").Columns.Add(dsAddRef.Tables(0).Columns(j).ColumnName)
                                    End If
                                    dsadd.Tables("ITEMDET").Rows(0).Item(j) = dsAddRef.Tables(0).Rows(count).Item(j)
                                Next
                                straddxml = objTDll.FnXMLInAttrFrmt(dsadd)
                                StringXml = FnAssignAddsToDS("LCKACCT", strScrMnVal, "1", straddxml, strCrtdDtTime, strCrtdBy, strOPRTN)
                                stradd = stradd + StringXml
                            Next

                            stradd = Replace(stradd, "<NewDataSet>", "")
                            stradd = Replace(stradd, "</NewDataSet>", "")
                            stradd = "<NewDataSet>" + stradd + "</NewDataSet>"
                            StrAddRet = objAdds.FuncSetToDB(strUnqID, stradd, "Y", "")
                            If StrAddRet(0) <> "-1" Then
                                strResultStatus = "0"
                            End If

                        End If
                    Else
                        '''' Checking for Maker Record level modification
                        SelectedItems = DsRtn.Tables("LON_tAcctCharges").Rows(0)("ChargeId")
                        ' On the queued path, charge rows take the real modifier and time.
                        If SelectedItems <> "" Then
                            FnAssignToDS(DsRtn, "LSTMODDT", strCrtdDtTime, "LON_tAcctCharges")
                            FnAssignToDS(DsRtn, "LSTMODBY", strCrtdBy, "LON_tAcctCharges")
                        End If
                        ' FnFetchFrmUnAuth tells whether a pending entry already exists. "0" leads
                        ' to inserting a new pending entry, and any other result updates the
                        ' existing one.
                        StrUnRet = objuna.FnFetchFrmUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)
                        If StrUnRet(0) = "0" Then
                            strCommit = "Y"
                            strApp = "N"

                            ' The master write receives strApp "N" in the slot that the create
                            ' path uses for StrHist.
                            strLclRet = objDAL.Func_LCK_sINSCtrlAcctMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, DsRtn, StrErrMsg), strApp, AllowOverride, strOPRTN)
                            If strLclRet(0) <> "-1" Then
                                strResultStatus = "0"
                            End If

                            ' The addresses are rebuilt, and only rows whose STATUS is "I" are sent
                            ' as new. Their statuses are then turned from "I" to "U" in the screen
                            ' copy, so the queued entry holds them as existing addresses.
                            If DsRtn.Tables("LCK_tInstEnt").Rows(0)("AcctLevelAdd") = "Y" Then
                                dsAddUpd = DsRtn.Copy()
                                ' The address XML is read here by the column name Address, where
                                ' the auto path reads the first cell by index.
                                straddxml = dsAddUpd.Tables("SAM_tAddDetl").Rows(0)("Address")
                                dsAddRef = objTDll.FnXMLToDS(straddxml, "")
                                straddxml = objTDll.FnXMLInEltFrmt(dsAddRef)
                                dsAddRef = objTDll.FnXMLToDS(straddxml, "")
                                dsadd.Tables.Add("ITEMDET")
                                stradd = ""
                                For count = 0 To dsAddRef.Tables(0).Rows.Count - 1
                                    For j = 0 To dsAddRef.Tables(0).Columns.Count - 1
                                        If count = 0 Then
                                            dsadd.Tables("ITEMDET").Columns.Add(dsAddRef.Tables(0).Columns(j).ColumnName)
                                        End If
                                        ' The lookup by name expects the parsed address table to
                                        ' be called ITEMDET. The single reusable row is created
                                        ' only when the first "I" address is met, and no fragment
                                        ' is built before that.
                                        If (dsAddRef.Tables("ITEMDET").Rows(count)("STATUS") = "I") Then
                                            If dsadd.Tables("ITEMDET").Rows.Count < 1 Then
                                                dradd = dsadd.Tables("ITEMDET").NewRow
                                                dsadd.Tables("ITEMDET").Rows.Add(dradd)
                                            End If
                                            dsadd.Tables("ITEMDET").Rows(0).Item(j) = dsAddRef.Tables(0).Rows(count).Item(j)
                                        End If
                                    Next
                                    If dsadd.Tables("ITEMDET").Rows.Count > 0 Then
                                        straddxml = objTDll.FnXMLInAttrFrmt(dsadd)
                                        ' The tag "NC" is passed instead of "MC", so new addresses
                                        ' added during a modification get creation and approval
                                        ' stamps through FnAssignAddsToDS.
                                        StringXml = FnAssignAddsToDS("LCKACCT", strScrMnVal, "1", straddxml, strCrtdDtTime, strCrtdBy, "NC")
                                        stradd = stradd + StringXml
                                    End If
                                Next
                                stradd = Replace(stradd, "<NewDataSet>", "")
                                stradd = Replace(stradd, "</NewDataSet>", "")
                                stradd = "<NewDataSet>" + stradd + "</NewDataSet>"

                                StrAddRet = objAdds.FuncSetToDB(strUnqID, stradd, "N", "")
                                If StrAddRet(0) <> "-1" Then
                                    strResultStatus = "0"
                                End If
                                ' The address XML is read again from DsRtn, because dsadd and
                                ' dsAddRef were changed by the loop above.
                                dsAddUpd = DsRtn.Copy()
                                stradd = dsAddUpd.Tables("SAM_tAddDetl").Rows(0)("Address")
                                dsAddUpd = objTDll.FnXMLToDS(stradd, "")
                                dsAddUpd.Tables(0).TableName = "ITEMDET"
                                For i = 0 To dsAddUpd.Tables("ITEMDET").Rows.Count - 1
                                    If dsAddUpd.Tables("ITEMDET").Rows(i)("STATUS") = "I" Then
                                        dsAddUpd.Tables("ITEMDET").Rows(i)("STATUS") = "U"
                                    End If
                                Next
                                stradd = objTDll.FnXMLInAttrFrmt(dsAddUpd)
                                DsRtn.Tables("SAM_tAddDetl").Rows(0)("Address") = stradd
                            End If

                            strScrChangXML = objTDll.FnDSToXML(DsRtn)
                            StrUnRet = objuna.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strCrtdBy, strCrtdDtTime, strScrChangXML)
                            If StrUnRet(0) <> "-1" Then
                                strResultStatus = "0"
                            End If
                        Else
                            ' A pending entry already exists, so the master row and any new
                            ' addresses are written again and the existing pending entry is
                            ' updated in place.
                            strApp = "N"

                            'PUTTING LSTMODDT IN DATASET
                            FnAssignToDS(DsRtn, "LSTMODDT", strCrtdDtTime, "LCK_tInstEnt")
                            FnAssignToDS(DsRtn, "LSTMODBY", strCrtdBy, "LCK_tInstEnt")
                            strLclRet = objDAL.Func_LCK_sINSCtrlAcctMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, DsRtn, StrErrMsg), strApp, AllowOverride, strOPRTN)
                            If strLclRet(0) <> "-1" Then
                                strResultStatus = "0"
                            End If
                            If DsRtn.Tables("LCK_tInstEnt").Rows(0)("AcctLevelAdd") = "Y" Then
                                dsAddUpd = DsRtn.Copy()
                                stradd = dsAddUpd.Tables("SAM_tAddDetl").Rows(0)("Address")
                                dsAddRef = objTDll.FnXMLToDS(stradd, "")
                                straddxml = objTDll.FnXMLInEltFrmt(dsAddRef)
                                If straddxml <> "" Then
                                    dsAddRef = objTDll.FnXMLToDS(straddxml, "")
                                    ' The table is renamed so the ITEMDET lookups in the loop
                                    ' below and in the status rewrite resolve.
                                    dsAddRef.Tables(0).TableName = "ITEMDET"
                                    dsadd.Tables.Add("ITEMDET")
                                    stradd = ""
                                    For count = 0 To dsAddRef.Tables(0).Rows.Count - 1
                                        For j = 0 To dsAddRef.Tables(0).Columns.Count - 1
                                            If count = 0 Then
                                                dsadd.Tables("ITEMDET").Columns.Add(dsAddRef.Tables(0).Columns(j).ColumnName)
                                            End If
                                            If (dsAddRef.Tables("ITEMDET").Rows(count)("STATUS") = "I") Then
                                                If dsadd.Tables("ITEMDET").Rows.Count < 1 Then
                                                    dradd = dsadd.Tables("ITEMDET").NewRow
                                                    dsadd.Tables("ITEMDET").Rows.Add(dradd)
                                                End If
                                                dsadd.Tables("ITEMDET").Rows(0).Item(j) = dsAddRef.Tables(0).Rows(count).Item(j)
                                            End If
                                        Next
                                        If dsadd.Tables("ITEMDET").Rows.Count > 0 Then
                                            straddxml = objTDll.FnXMLInAttrFrmt(dsadd)
                                            StringXml = FnAssignAddsToDS("LCKACCT", strScrMnVal, "1", straddxml, strCrtdDtTime, strCrtdBy, "NC")
                                            stradd = stradd + StringXml
                                        End If
                                    Next
                                    stradd = Replace(stradd, "<NewDataSet>", "")
                                    stradd = Replace(stradd, "</NewDataSet>", "")
                                    stradd = "<NewDataSet>" + stradd + "</NewDataSet>"

                                    StrAddRet = objAdds.FuncSetToDB(strUnqID, stradd, "N", "")
                                    If StrAddRet(0) <> "-1" Then
                                        strResultStatus = "0"
                                    End If
                                    ' Statuses are switched from "I" to "U" on dsAddRef itself.
                                    ' Its attribute form then replaces the screen's address XML
                                    ' before the pending entry is updated.
                                    For count = 0 To dsAddRef.Tables("ITEMDET").Rows.Count - 1
                                        If (dsAddRef.Tables("ITEMDET").Rows(count)("STATUS") = "I") Then
                                            dsAddRef.Tables("ITEMDET").Rows(count)("STATUS") = "U"
                                        End If
                                    Next

                                    stradd = objTDll.FnXMLInAttrFrmt(dsAddRef)
                                    DsRtn.Tables("SAM_tAddDetl").Rows(0)("Address") = stradd
                                End If
                            End If

                            strScrChangXML = objTDll.FnDSToXML(DsRtn)
                            StrUnRet = objuna.FnUpdateUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strScrChangXML, strCrtdBy, strCrtdDtTime)
                            If StrUnRet(0) <> "-1" Then
                                strResultStatus = "0"
                            End If
                        End If
                    End If
                    If strResultStatus = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                        strLclRet(1) = StrErrMsg
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, Ds, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        strLclRet(1) = StrErrMsg
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, Ds, StrErrMsg)
                        StrRet(0) = "0"
                    End If
                    If strResultStatus = "-1" Then
                        objTxn.FuncCommitTransaction(strUnqID)
                        strtxnflag = "N"
                    Else
                        objTxn.FuncRollbackTransaction(strUnqID)
                        strtxnflag = "N"
                    End If

                Case "NF"

                    ' Saving a new draft stores the whole screen XML under the record key and
                    ' display text. Nothing is validated.
                    tranmode2 = objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.TranSnapShot)
                    strtxnflag = "Y"
                    strscreenxml = objTDll.FnDSToXML(DsRtn)
                    strLclRet = objdraft.FnInsertDraft(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strscreenxml, strCrtdBy, strCrtdDtTime)
                    If strLclRet(0) <> "-1" Then
                        strResultStatus = "0"
                    End If

                    If strResultStatus = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTDll.FNReadResource("P005", strlang, "MSG"), "")
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        StrRet(0) = "0"
                    End If

                    If strResultStatus = "-1" Then
                        objTxn.FuncCommitTransaction(strUnqID)
                        strtxnflag = "N"
                    Else
                        objTxn.FuncRollbackTransaction(strUnqID)
                        strtxnflag = "N"
                    End If
                Case "GF"
                    ' Updating a draft replaces the stored screen XML for the draft key strPKID.
                    tranmode2 = objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.TranSnapShot)
                    strtxnflag = "Y"
                    strscreenxml = objTDll.FnDSToXML(DsRtn)
                    strLclRet = objdraft.FnUpdateDraft(strUnqID, strPKID, StrDispFld, strscreenxml, strCrtdBy, strCrtdDtTime)
                    If strLclRet(0) <> "-1" Then
                        strResultStatus = "0"
                    End If

                    If strResultStatus = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTDll.FNReadResource("P005", strlang, "MSG"), "")
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        StrRet(0) = "0"
                    End If

                    If strResultStatus = "-1" Then
                        objTxn.FuncCommitTransaction(strUnqID)
                        strtxnflag = "N"
                    Else
                        objTxn.FuncRollbackTransaction(strUnqID)
                        strtxnflag = "N"
                    End If

                ' Approval of a pending change. FnApprove returns "1" with the stored screen and
                ' the approval columns. Results "2" to "5" select messages P014, P007, V040 and
                ' P008, and all of them except "2" roll back.
                Case "A"
                    Dim StrApvRet(2) As String

                    strPKID = DsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    tranmode2 = objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.TranSnapShot)
                    strtxnflag = "Y"
                    StrApvRet = objuna.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strCrtdBy, strCrtdDtTime)
                    Dim dsApprove As New DataSet
                    Dim dsApp As New DataSet
                    Dim dsRecStatus As New DataSet
                    ' The payload's first cell is the pending screen XML. Its remaining columns
                    ' carry the approval values stamped onto the record.
                    If StrApvRet(0) = "1" Then
                        dsRecStatus = objTDll.FnXMLToDS(StrApvRet(1), "")
                        dsApprove = objTDll.FnXMLToDS(dsRecStatus.Tables(0).Rows(0)(0), "")
                        dsApp = dsApprove.Copy()

                        ' The loop starts at column 1 to skip that XML cell. FnAssignToDSApp
                        ' overwrites existing values, so each approval value replaces whatever the
                        ' stored screen held.
                        For intj = 1 To dsRecStatus.Tables(0).Columns.Count - 1
                            FnAssignToDSApp(dsApp, dsRecStatus.Tables(0).Columns(intj).ToString, dsRecStatus.Tables(0).Rows(0)(intj), "LCK_tInstEnt")
                        Next

                        SelectedItems = dsApp.Tables("LON_tAcctCharges").Rows(0)("ChargeId")
                        If SelectedItems <> "" Then
                            FnAssignToDSApp(dsApp, "LSTAPPRVDDT", strCrtdDtTime, "LON_tAcctCharges")
                            FnAssignToDSApp(dsApp, "LSTAPPRVDBY", strCrtdBy, "LON_tAcctCharges")
                        End If

                        ' objDAL receives the schema only on this path, before the approving
                        ' update.
                        objDAL.ScrXmlSchema = _ScrXmlSchema
                        strChrgFlg = "N"
                        strAppFlg = "Y"
                        StrDALRet = objDAL.FN_LCK_sUPDCtrlAcctMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsApp, StrErrMsg), AllowOverride, strChrgFlg, strAppFlg, strOPRTN, _ScrXmlCaption)

                        If StrDALRet(0) <> "-1" Then
                            strResultStatus = "0"
                        End If

                        ' If the approving update fails, the transaction is rolled back at once
                        ' and the data layer's own message is returned with status "0". Because
                        ' strtxnflag is then "N", Finally does not roll back a second time.
                        If strResultStatus = "0" Then

                            StrErrMsg = StrDALRet(1)
                            strLclRet(0) = "0"
                            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DsRtn, StrErrMsg)
                            objTxn.FuncRollbackTransaction(strUnqID)
                            strtxnflag = "N"
                            Return strLclRet
                        End If

                        If StrDALRet(0) = "-1" Then
                            StrUnRet = objuna.FnDeleteUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)
                            If StrUnRet(0) <> "-1" Then
                                strResultStatus = "0"
                            End If
                        End If

                        ' Addresses are taken from DsRtn, the screen as posted, not from dsApp,
                        ' the stored pending copy.
                        If DsRtn.Tables("LCK_tInstEnt").Rows(0)("AcctLevelAdd") = "Y" Then
                            If strResultStatus = "-1" Then
                                dsAddUpd = DsRtn.Copy()

                                straddxml = dsAddUpd.Tables("SAM_tAddDetl").Rows(0)(0)
                                If straddxml <> "" Then
                                    dsAddRef = objTDll.FnXMLToDS(straddxml, "")
                                    straddxml = objTDll.FnXMLInEltFrmt(dsAddRef)
                                    dsAddRef = objTDll.FnXMLToDS(straddxml, "")
                                    dsadd.Tables.Add("ITEMDET")
                                    dradd = dsadd.Tables("ITEMDET").NewRow
                                    dsadd.Tables("ITEMDET").Rows.Add(dradd)
                                    stradd = ""
                                    For count = 0 To dsAddRef.Tables(0).Rows.Count - 1
                                        For j = 0 To dsAddRef.Tables(0).Columns.Count - 1
                                            If count = 0 Then
                                                dsadd.Tables("ITEMDET").Columns.Add(dsAddRef.Tables(0).Columns(j).ColumnName)
                                            End If
                                            dsadd.Tables("ITEMDET").Rows(0).Item(j) = dsAddRef.Tables(0).Rows(count).Item(j)
                                        Next
                                        ' The approval columns are added to the reused ITEMDET row
                                        ' only on the first pass. Later passes overwrite only the
                                        ' address's own columns by index, so those extra columns
                                        ' keep their first-pass values for every address.
                                        If count = 0 Then
                                            For intk = 1 To dsRecStatus.Tables(0).Columns.Count - 1
                                                FnAssignToDS(dsadd, dsRecStatus.Tables(0).Columns(intk).ToString, dsRecStatus.Tables(0).Rows(0)(intk), "ITEMDET")
                                            Next
                                        End If
                                        straddxml = objTDll.FnXMLInAttrFrmt(dsadd)
                                        StringXml = FnAssignAddsToDS("LCKACCT", strScrMnVal, "1", straddxml, strCrtdDtTime, strCrtdBy, strOPRTN)
                                        stradd = stradd + StringXml
                                    Next

                                    stradd = Replace(stradd, "<NewDataSet>", "")
                                    stradd = Replace(stradd, "</NewDataSet>", "")
                                    stradd = "<NewDataSet>" + stradd + "</NewDataSet>"

                                    ' Approval passes flags "Y" and "A" to FuncSetToDB.
                                    StrAddRet = objAdds.FuncSetToDB(strUnqID, stradd, "Y", "A")
                                    If StrAddRet(0) <> "-1" Then
                                        strResultStatus = "0"
                                    End If

                                End If
                            End If
                        End If
                        If strResultStatus = "-1" Then
                            strMsgCode = "P003"
                            StrRet(0) = "-1"
                        Else
                            strMsgCode = "E001"
                        End If
                    ElseIf StrApvRet(0) = "2" Then
                        strMsgCode = "P014"
                    ElseIf StrApvRet(0) = "3" Then
                        strMsgCode = "P007"
                        strResultStatus = "0"
                    ElseIf StrApvRet(0) = "4" Then
                        strMsgCode = "V040"
                        strResultStatus = "0"
                    ElseIf StrApvRet(0) = "5" Then
                        strMsgCode = "P008"
                        strResultStatus = "0"
                    End If
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsgCode, "Process", objTDll.FNReadResource(strMsgCode, strlang, "MSG"), "")
                    If strResultStatus = "-1" Then
                        objTxn.FuncCommitTransaction(strUnqID)
                        strtxnflag = "N"
                    Else
                        objTxn.FuncRollbackTransaction(strUnqID)
                        strtxnflag = "N"
                        StrRet(0) = "0"
                    End If


                Case "R"
                    ' Rejection first marks the pending entry rejected. Only when that returns
                    ' "-1" is the master row updated, with "R" and "N" passed in the two flag
                    ' slots.
                    tranmode2 = objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.TranSnapShot)
                    strtxnflag = "Y"
                    StrRejRet = objuna.FnReject(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)
                    If StrRejRet(0) = "-1" Then
                        dEdit = "R"
                        strRec = "N"
                        strLclRet = objDAL.FN_LCK_sUPDCtrlAcctMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, DsRtn, StrErrMsg), AllowOverride, dEdit, strRec, strOPRTN, "")
                        If strLclRet(0) <> "-1" Then
                            strResultStatus = "0"
                        End If
                        If strResultStatus = "-1" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "Process", objTDll.FNReadResource("P004", strlang, "MSG"), "")
                            StrRet(0) = "-1"
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                            StrRet(0) = "0"
                        End If
                    Else
                        strResultStatus = "0"
                        StrRet(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    End If
                    If strResultStatus = "-1" Then
                        objTxn.FuncCommitTransaction(strUnqID)
                        strtxnflag = "N"
                        strLclRet(0) = "0"
                    Else
                        objTxn.FuncRollbackTransaction(strUnqID)
                        strtxnflag = "N"
                    End If
            End Select
            ' Every branch that does not return early ends here, so the merged messages and DsRtn
            ' form slot 1.
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DsRtn, StrErrMsg)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            ' An exception thrown between a begin and its commit or rollback leaves strtxnflag at
            ' "Y" if it had been set, and the work is then rolled back before the connection
            ' closes.
            If strtxnflag = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region

#Region "Assign Address To Dataset"
    ''' <summary>
    ''' Takes one address as XML, stamps approval, modification and creation columns according to
    ''' the operation tag, and returns it again in attribute form. The local dsadd hides the class
    ''' field of the same name, so the caller's working dataset is not changed.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
        Try
            Dim dsadd As DataSet
            Dim ADD As New Data.DataTable
            Dim strAppRet() As String
            dsadd = New DataSet
            strAppRet = New String(2) {}
            dsadd = objTDll.FnXMLToDS(strAddsXml, "")
            dsadd.Tables(0).TableName = "ITEMDET"
            ' The create and approve tags call FnChkApprv again for each address, so the address
            ' is stamped the same way as the master row on the auto or queued path.
            If Oprtn = "NC" Or Oprtn = "GC" Then
                strAppRet = objuna.FnChkApprv(strUnqID, StrMnuId)
                If strAppRet(0) = "0" Then
                    'Putting LSTAPPRVDBY and LSTAPPRVDDT INTO ITEMDET DATASET
                    FnAssignToDS(dsadd, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(dsadd, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(dsadd, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsadd, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsadd, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    'Putting LSTAPPRVDBY and LSTAPPRVDDT INTO ITEMDET DATASET
                    FnAssignToDS(dsadd, "LSTAPPRVDBY", "", "ITEMDET")
                    FnAssignToDS(dsadd, "LSTAPPRVDDT", "", "ITEMDET")
                    FnAssignToDS(dsadd, "APPROVE", "N", "ITEMDET")
                    FnAssignToDS(dsadd, "REJECT", "", "ITEMDET")
                    FnAssignToDS(dsadd, "SENDTOEDIT", "Y", "ITEMDET")
                End If
                ' For the create and modify tags, SUBID, PURPOSE and ID are written with
                ' FnAssignToDSApp, which overwrites existing values. The approve tag uses
                ' FnAssignToDS, which fills them only when the column is missing.
                FnAssignToDSApp(dsadd, "SUBID", SubID, "ITEMDET")
                FnAssignToDSApp(dsadd, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDSApp(dsadd, "ID", KeyFldID, "ITEMDET")
            ElseIf Oprtn = "MC" Then
                FnAssignToDSApp(dsadd, "SUBID", SubID, "ITEMDET")
                FnAssignToDSApp(dsadd, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDSApp(dsadd, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(dsadd, "LSTMODBY", AccessdBy, "ITEMDET")
                FnAssignToDS(dsadd, "LSTMODDT", AccessdDt, "ITEMDET")
            ElseIf Oprtn = "A" Then
                strAppRet = objuna.FnChkApprv(strUnqID, StrMnuId)
                If strAppRet(0) = "0" Then
                    'Putting LSTAPPRVDBY and LSTAPPRVDDT INTO ITEMDET DATASET
                    FnAssignToDS(dsadd, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(dsadd, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(dsadd, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsadd, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsadd, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    ' When approval is not automatic, the address is marked approved without
                    ' touching LSTAPPRVDBY or LSTAPPRVDDT.
                    FnAssignToDS(dsadd, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsadd, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsadd, "SENDTOEDIT", "N", "ITEMDET")
                End If
                FnAssignToDS(dsadd, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(dsadd, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(dsadd, "SUBID", SubID, "ITEMDET")
            End If


            ' Creator and creation time are added only when the address lacks those columns, so an
            ' address that already has them keeps its original values.
            FnAssignToDS(dsadd, "CRTDBY", AccessdBy, "ITEMDET")
            FnAssignToDS(dsadd, "CRTDDT", AccessdDt, "ITEMDET")
            Return objTDll.FnXMLInAttrFrmt(dsadd)
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Delete From DB"

    ''' <summary>
    ''' Deletes the record and any pending entries for it in one transaction. It commits only when
    ''' both steps return "-1", and the reply's slot 1 carries the message built along the way.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim tranmode As Boolean
        Dim DsUnAuth As Data.DataSet
        Dim StrId, StrUnAuth, strdeltd As String
        Try
            strLclRet(0) = "-1"
            StrRet(0) = "-1"
            DsUnAuth = New DataSet
            StrId = "-1"
            strdeltd = "-1"
            FnAssgnEvToStr(strXml, ColnEntVar, Ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, DsRtn, StrErrMsg, _ScrXmlSchema)
            StrBrID = DsRtn.Tables(0).Rows(0)("BrID")
            StrPrdID = DsRtn.Tables(0).Rows(0)("PrdID")
            StrAcctID = DsRtn.Tables(0).Rows(0)("AcctID")

            strPKID = DsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

            strTblName = DsRtn.Tables(0).TableName
            strScrMnVal = DsRtn.Tables(0).Rows(0)("BrID") + "|" + DsRtn.Tables(0).Rows(0)("PrdID") + "|" + DsRtn.Tables(0).Rows(0)("AcctID")
            DsRtn.Tables("TBLCONTROL").Rows(0)("ScrMVal") = strScrMnVal
            DsRtn.Tables("TBLCONTROL").Rows(0)("MnuID") = StrMnuId
            DsRtn.Tables("TBLCONTROL").Rows(0)("BusnsDate") = strBusnsDt
            DsRtn.Tables("LCK_tInstEnt").Rows(0)("CyID") = strCurrID
            ' strXml is rebuilt from DsRtn after the control row has been stamped, and that
            ' stamped XML is what the delete call receives.
            strXml = objTDll.FnDSToXML(DsRtn)

            objTxn.FuncCreateConnection(strUnqID, StrConn)
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.TranSnapShot)
            ' tranmode tracks the open transaction as strtxnflag does in FnSetToDB. Finally rolls
            ' back if an exception leaves it True.
            tranmode = True
            ' Both outcomes of this check lead through the same steps below.
            StrId = objDAL.Fn_LCK_sAcctEnt_AppChk(strUnqID, StrBrID, StrPrdID, StrAcctID)
            If StrId = "-1" Then
                ' Pending entries are removed first. The master record is deleted only if that
                ' succeeds, and a failure there gives status "1" with message E001.
                strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                If strLclRet(0) <> "-1" Then
                    strdeltd = "0"
                End If

                If strLclRet(0) = "-1" Then
                    strLclRet = objDAL.Fn_LCK_sAcctInst_DEL(strUnqID, StrMnuId, strXml, strOPRTN, StrBrID, StrPrdID, StrAcctID, strlang)
                    If strLclRet(0) <> "-1" Then
                        strdeltd = "0"
                    End If
                    If strLclRet(0) = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                        strLclRet(0) = "-1"
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DsRtn, StrErrMsg)
                    Else
                        ' When the delete itself fails, the data layer's returned message becomes
                        ' the reply message.
                        StrErrMsg = strLclRet(1)
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DsRtn, StrErrMsg)
                    End If
                Else
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    strLclRet(0) = "1"
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DsRtn, StrErrMsg)
                End If
            Else
                strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                If strLclRet(0) <> "-1" Then
                    strdeltd = "0"
                End If

                If strLclRet(0) = "-1" Then
                    strLclRet = objDAL.Fn_LCK_sAcctInst_DEL(strUnqID, StrMnuId, strXml, strOPRTN, StrBrID, StrPrdID, StrAcctID, strlang)
                    If strLclRet(0) <> "-1" Then
                        strdeltd = "0"
                    End If
                    If strLclRet(0) = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                        strLclRet(0) = "-1"
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DsRtn, StrErrMsg)
                    Else
                        StrErrMsg = strLclRet(1)
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DsRtn, StrErrMsg)
                    End If
                Else
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    strLclRet(0) = "1"
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DsRtn, StrErrMsg)
                End If
            End If

            ' strdeltd stays "-1" only if every step returned "-1". Then the delete commits;
            ' otherwise it rolls back with status "0".
            If strdeltd = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                tranmode = False
                StrRet(0) = "-1"
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                tranmode = False
                StrRet(0) = "0"
            End If
            StrRet(1) = strLclRet(1)
            Return StrRet


        Catch ex As Exception
            Throw
        Finally
            If tranmode = True Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

#End Region

#Region "Return List Items"

    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            Dim CollItm, CollParam, colSecSts As Collection
            Dim strAdd() As String
            CollParam = New Collection
            CollItm = New Collection
            Dim dsPrd As New DataSet

            FnAssgnEvToStr(strxml, ColnEntVar, Ds)
            objTxn.FuncCreateConnection(strUnqID, StrConn)
            If strPurpose = "LCharge" Then
                strAdd = objDAL.FnGetPrdID(strUnqID, StrMnuId)
                dsPrd = objTDll.FnXMLToDS(strAdd(1), "")
                StrPrdID = dsPrd.Tables(0).Rows(0)("PrdID")
                CollParam.Add("@P_PrdID")
                CollItm.Add(StrPrdID)
            End If
            ObjWELNONO.FuncInitComp()
            DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, CollItm, CollParam)
            Return objTDll.FnDSToXML(DsObj)
        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

#End Region

#Region "AutoNum"
    ''' <summary>
    ''' Takes the next sequence value for a purpose and branch and returns the Value column of the
    ''' first row. An empty result falls through and returns Nothing.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim ds, dsAutnum As DataSet
            ds = New DataSet
            dsAutnum = New DataSet

            ds = objTDll.FnXMLToDS(objseq.GetNextValue(strUnqID, strPurpose, strBrID), "")
            If ds.Tables(0).Rows.Count > 0 Then
                Return ds.Tables(0).Rows(0)("Value")

            End If

        Catch ex As Exception
            Throw
        Finally

        End Try
    End Function
#End Region

#Region "Call From UI Event"

    ''' <summary>
    ''' Handles screen control events. A customer id change validates the customer and then loads
    ''' its name, date of birth and address. The account-address checkbox switches address rows
    ''' between editable and read-only. The charge list control fills ChargeId from the product.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal Strctrlname As String, ByVal StrEventname As String, _
                                     Optional ByVal AllowOverride As Boolean = False)
        Try
            Dim dsCus As New DataSet


            StrRet(0) = "-1"
            FnAssgnEvToStr(xmlstr, ColnEntVar, Ds)
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, DsRtn, StrErrMsg, _ScrXmlSchema)
            StrBrID = DsRtn.Tables("LCK_tInstEnt").Rows(0)("BrID")
            StrPrdID = DsRtn.Tables("LCK_tInstEnt").Rows(0)("PrdID")
            strCusId = DsRtn.Tables("LCK_tInstEnt").Rows(0)("CusID")
            tranmode1 = objTxn.FuncCreateConnection(strUnqID, StrConn)
            ' VB's And evaluates all three tests. The customer lookup runs only for a non-empty id
            ' on the TXTCusID TextChanged event, and a "0" result adds V002 with the field caption
            ' and sets status "0".
            If strCusId <> "" And Strctrlname = "TXTCusID" And StrEventname = "TextChanged" Then
                StrtblNm = ""
                StrFldNm = ""
                StrMsgParam = ""
                Dim dataCap As String = ""
                Dim strCtrlCusId As String = ""
                Dim MsgCap As String
                strCtrlCusId = DsRtn.Tables("LCK_tInstEnt").Rows(0)("CusID")
                StrtblNm = "LCK_tInstEnt"
                StrFldNm = "CusID"
                strLclRet = objDAL.FnFetchCusDetl(xmlstr, strUnqID, StrBrID, strCtrlCusId)
                If strLclRet(0) = "0" Then '' error message needs to be displayed
                    ''Set message param
                    StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                    dataCap = objTDll.FNReadResource("V002", strlang, "MSG")
                    MsgCap = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, dataCap)
                    'Set error message
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", MsgCap, "")

                    strLclRet(1) = StrErrMsg
                    StrRet(0) = "0"

                End If
            End If


            ' Status "0" from the check above skips loading the customer. Because the ElseIf chain
            ' below hangs off this If, the checkbox and charge branches run only when this
            ' condition is false.
            If strCusId <> "" And StrRet(0) = "-1" And Strctrlname = "TXTCusID" And StrEventname = "TextChanged" Then
                Dim dstemp As New Data.DataTable("SAM_tAddDetl")
                dstemp = DsRtn.Tables("SAM_tAddDetl").Copy()
                ' StrRet is replaced by the lookup's array, whose payload gives CusID, AcctName
                ' and DOB from its first row.
                StrRet = objDAL.FnFetchCusDetl(xmlstr, strUnqID, StrBrID, strCusId)
                dsCus = objTDll.FnXMLToDS(StrRet(1), "")
                DsRtn.Tables("LCK_tInstEnt").Rows(0)("CusID") = dsCus.Tables(0).Rows(0)("CusID")
                DsRtn.Tables("LCK_tInstEnt").Rows(0)("AcctName") = dsCus.Tables(0).Rows(0)("AcctName")
                DsRtn.Tables("CUS_tCusMst").Rows(0)("DOB") = dsCus.Tables(0).Rows(0)("DOB")
                Dim objdbAddress As New DAL_Address

                ' The customer's address replaces the screen's address table when the lookup
                ' returns "-1". Otherwise the address table from the request stays.
                StrRet = objdbAddress.FuncFetchAddDetail(strUnqID, strCusId, "CUS", "")

                If StrRet(0) = "-1" Then
                    dsCus = New DataSet
                    dsCus = objTDll.FnXMLToDS(StrRet(1), "")
                    Dim dr As DataRow
                    dstemp = New Data.DataTable
                    dstemp.Columns.Add("ADDRESS", Type.GetType("System.String"))
                    dr = dstemp.NewRow()
                    dstemp.Rows.Add(dr)
                    dstemp.Rows(0)("ADDRESS") = objTDll.FnXMLInAttrFrmt(dsCus)
                    dstemp.TableName = "SAM_tAddDetl"
                    DsRtn.Tables.Remove("SAM_tAddDetl")
                    DsRtn.Tables.Add(dstemp)
                    DsRtn.Tables("SAM_tAddDetl").Rows(0)("ADDRESS") = objTDll.FnXMLInAttrFrmt(dsCus)
                    StrRet(0) = "-1"
                End If


            ElseIf Strctrlname = "CHKAcctLevelAdd" And StrEventname = "CheckedChanged" Then
                ' Turning account-level address on marks every address row "I" and makes the
                ' address editable. Turning it off clears every status and sets the address
                ' read-only. An empty address string is written back unchanged in both cases.
                If DsRtn.Tables("LCK_tInstEnt").Rows(0)("AcctLevelAdd") = "Y" Then
                    dsAddUpd = DsRtn.Copy()
                    stradd = dsAddUpd.Tables("SAM_tAddDetl").Rows(0)(0)
                    If stradd <> "" Then
                        dsAddUpd = objTDll.FnXMLToDS(stradd, "")
                        dsAddUpd.Tables(0).TableName = "ITEMDET"
                        For i = 0 To dsAddUpd.Tables("ITEMDET").Rows.Count - 1
                            dsAddUpd.Tables("ITEMDET").Rows(i)("STATUS") = "I"
                        Next
                        stradd = objTDll.FnXMLInAttrFrmt(dsAddUpd)

                    End If
                    DsRtn.Tables("SAM_tAddDetl").Rows(0)("ADDRESS") = stradd
                    DsRtn.Tables("TBLCONTROL").Rows(0)("AddressRdOnly") = "N"
                    StrRet(0) = "-1"

                Else
                    dsAddUpd = DsRtn.Copy()
                    stradd = dsAddUpd.Tables("SAM_tAddDetl").Rows(0)(0)
                    If stradd <> "" Then
                        dsAddUpd = objTDll.FnXMLToDS(stradd, "")
                        dsAddUpd.Tables(0).TableName = "ITEMDET"
                        For i = 0 To dsAddUpd.Tables("ITEMDET").Rows.Count - 1
                            dsAddUpd.Tables("ITEMDET").Rows(i)("STATUS") = ""
                        Next
                        stradd = objTDll.FnXMLInAttrFrmt(dsAddUpd)

                    End If
                    DsRtn.Tables("SAM_tAddDetl").Rows(0)("ADDRESS") = stradd
                    DsRtn.Tables("TBLCONTROL").Rows(0)("AddressRdOnly") = "Y"
                    StrRet(0) = "-1"

                End If
            ElseIf StrPrdID <> "" And Strctrlname = "CKLChargeId" Then
                ' The charge ids are appended in the same pipe-separated form as in new mode, so
                ' the existing ChargeId value is extended rather than replaced.
                strChargeId = objDAL.FnFetchChrgeID(strUnqID, StrPrdID)
                If strChargeId(0) = "-1" Then
                    dsChrgTmp = objTDll.FnXMLToDS(strChargeId(1), "")
                    For inti = 0 To dsChrgTmp.Tables(0).Rows.Count - 1
                        If dsChrgTmp.Tables(0).Rows.Count - 1 = inti Or dsChrgTmp.Tables(0).Rows.Count = 1 Then
                            DsRtn.Tables("LON_tAcctCharges").Rows(0)("ChargeId") = DsRtn.Tables("LON_tAcctCharges").Rows(0)("ChargeId") + dsChrgTmp.Tables(0).Rows(inti)("ChargeId")
                        Else
                            DsRtn.Tables("LON_tAcctCharges").Rows(0)("ChargeId") = DsRtn.Tables("LON_tAcctCharges").Rows(0)("ChargeId") + (dsChrgTmp.Tables(0).Rows(inti)("ChargeId") + "|")
                        End If
                    Next
                End If
            End If

            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DsRtn, StrErrMsg)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region

#Region " GenCode Checking"
    ''' <summary>
    ''' Offers the current number back to the sequence. When the result's Changed column is not "0",
    ''' the sequence's Value is returned; otherwise the number passed in is kept.
    ''' </summary>
    Public Function FuncGenCodeChk(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim ds As New DataSet
        Dim ds2 As New DataSet
        Dim strGetVal As String
        Try
            ds2 = objTDll.FnXMLToDS(objseq.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
            If ds2.Tables(0).Rows(0)("Changed") <> "0" Then
                strGetVal = ds2.Tables(0).Rows(0)("Value")
            Else
                strGetVal = strCurVal
            End If

            Return strGetVal
        Catch ex As Exception
            Throw
        Finally
            ds = Nothing
            ds2 = Nothing
        End Try

    End Function
#End Region

#Region "Dataset Manipulation"

    ''' <summary>
    ''' Adds the column as a string column when missing, then writes the value into every row. An
    ''' empty value writes nothing, so existing cells keep their content.
    ''' </summary>
    Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblName As String = "0")
        Dim blnFlg As Boolean = False
        Try
            Dim j, i As Integer
            For j = 0 To DSet.Tables(StrTblName).Columns.Count - 1
                If DSet.Tables(StrTblName).Columns(j).ColumnName = strItmName Then
                    blnFlg = True
                    Exit For
                End If
            Next
            If blnFlg = False Then
                DSet.Tables(StrTblName).Columns.Add(strItmName, Type.GetType("System.String"))
            End If
            For i = 0 To DSet.Tables(StrTblName).Rows.Count - 1
                If strItmVal <> "" Then
                    DSet.Tables(StrTblName).Rows(i)(strItmName) = strItmVal.ToString
                End If

            Next

        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Acts only when the column is missing: it adds the column and writes the value into every
    ''' row. When the column already exists nothing is changed, and an empty value leaves the new
    ''' column unset.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
        Try
            Dim x As Integer
            If DSet.Tables(TblNumber).Columns.Contains(ItmName) = False Then
                DSet.Tables(TblNumber).Columns.Add(ItmName, Type.GetType("System.String"))
                For x = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    If (ItmVal <> "") Then
                        DSet.Tables(TblNumber).Rows(x)(ItmName) = ItmVal.ToString
                    End If
                Next
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

#Region "Page Properties"
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property

    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set
    End Property

    ''' <summary>
    ''' The caption XML is read when building field captions for messages and is handed to objBL
    ''' and, during approval, to objDAL.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property

    ''' <summary>
    ''' The schema must be set before any parse, since every call to FuncGetXMLString in this class
    ''' passes it.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property
#End Region

End Class
