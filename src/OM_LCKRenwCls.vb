''' <summary>
''' Serves one account screen whose record is keyed by branch, product and account and whose
''' AccStatus is "Renewal", "Closure" or another value. It loads the record, handles screen events,
''' saves changes directly or through the pending queue kept by objuna, approves, rejects and
''' deletes. Each public method except FnRtnListItem and FnTaskGroup calls FnAssgnEvToStr before its
''' own work. That call fills the shared fields the rest of the method reads, so those fields
''' describe only the latest request. Results are string arrays where element 0 is a status, with
''' "-1" treated as success and "0" as failure, and element 1 is screen XML rebuilt by
''' FuncSetXMLString with the message block. Writes run in a transaction keyed by strUnqID, and
''' TxnFlag records whether it is still open so each Finally can roll it back before closing the
''' connection.
''' </summary>
Public Class OM_LCKRenwCls
    ''' <summary>
    ''' Shared result arrays with upper bound 2, so they have three slots, of which only 0 and 1 are
    ''' filled here. Methods may return these same instances, so their contents change on the next
    ''' call.
    ''' </summary>
    Dim StrRet As String() = New String(2) {}
    Dim StrLclRet As String() = New String(2) {}
    Dim strXML As String
    Dim strScrID As String
    Dim strUsrID As String
    Dim strOPRTN As String
    Dim strMnuID As String
    Dim strKeyID As String
    Dim StringXml As String
    Dim strKyFlds As String
    Dim strScrMVal As String
    Dim strTblName As String
    Dim strConn As String
    Dim strUnqID As String
    Dim strPkid As String
    Dim intretval As Integer
    Dim strDtTime As String
    Dim strbusndate As String
    Dim stropbrid As String
    Dim strdispfld As String
    Dim strscreenxml As String
    Dim BlnRes As Boolean = False
    Dim dsOM As DataSet
    Dim colParam As Collection
    ''' <summary>
    ''' Entity variables parsed from the request. FnChngEntColValues edits them in place, and
    ''' FuncSetXMLString writes them back into each response.
    ''' </summary>
    Dim ColnEntVar() As Collection
    ''' <summary>
    ''' Schema passed to FuncGetXMLString when the request is split into entity variables and screen
    ''' tables. It is also copied into objbl before each validation call.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property
    ''' <summary>
    ''' Passed on to objbl before record validation and not otherwise read here.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property
    ''' <summary>
    ''' When not empty, a queued "MC" save also checks the queue under this menu and may insert an
    ''' entry there, using ParentXML as that entry's screen data.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set
    End Property
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property
    ''' <summary>
    ''' Parses the request twice. The first pass uses the screen schema and fills Coln with entity
    ''' variables and DS with screen tables. The second pass fills ds1, whose table 0 row 0 holds
    ''' the event header. It then sets the shared fields that later steps read. DS must contain
    ''' TBLCONTROL, TBLCONTROLDEF and LCK_tInstEnt, each with a row, and BrID, AcctID and PrdID in
    ''' row 0 of table 0. A missing table, row or column raises an exception, which is rethrown.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            DS = New DataSet
            Dim ds1 As New DataSet
            objXMLMsg.FuncGetXMLString(strXML, Coln, DS, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(strXML, ds1, DS, StrErrMsg)
            strScrID = (ds1.Tables(0).Rows(0).Item("evScrId"))
            strUsrID = (ds1.Tables(0).Rows(0).Item("evUsrId"))
            strOPRTN = (ds1.Tables(0).Rows(0).Item("evOprtnTag"))
            strMnuID = (ds1.Tables(0).Rows(0).Item("evMnuId"))
            strLang = (ds1.Tables(0).Rows(0).Item("evUsrBrwLang"))
            strDtTime = ds1.Tables(0).Rows(0).Item("evDateTime")
            strTblName = DS.Tables(0).TableName
            ' Session key used for the connection and for every data call. Example: user "U1",
            ' screen "S2" and time "10 00 05" give "U1S2100005" once the next line drops the
            ' spaces.
            strUnqID = strUsrID & strScrID & strDtTime
            strUnqID = Replace(strUnqID, " ", "")
            ' Each public method opens its connection with this string after this call, so the
            ' call must come first.
            strConn = objBConfg.GetCnStr
            ' Keys come from row 0 of the first screen table, whatever that table is named.
            Strbrid = DS.Tables(0).Rows(0).Item("BrID")
            stracctid = DS.Tables(0).Rows(0).Item("AcctID")
            strprdid = DS.Tables(0).Rows(0).Item("PrdID")
            strbusndate = ds1.Tables(0).Rows(0).Item("evBusnsDt")
            stropbrid = (ds1.Tables(0).Rows(0).Item("evBrId"))

            ' Account name passed as display text to the queue insert and update calls.
            strdispfld = DS.Tables("LCK_tInstEnt").Rows(0).Item("AcctName")
            ' Record key given to the queue calls. Example: BrID "001", PrdID "P7" and AcctID "A9"
            ' give "001|P7|A9".
            strScrMVal = Strbrid & "|" & strprdid & "|" & stracctid
            ' Stamps the event business date before the serialisation below, so strscreenxml
            ' carries that date.
            DS.Tables("TBLCONTROL").Rows(0).Item("BusnsDate") = ds1.Tables(0).Rows(0).Item("evBusnsDt")
            strPkid = DS.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            ' XML snapshot of the screen tables. The fetch, save, reject and delete paths rebuild
            ' data sets from this string instead of reusing DS.
            strscreenxml = objTheDll.FnDSToXML(DS)

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Adds ItmName to table 0 as a string column when it is absent, then writes ItmVal into that
    ''' column of every row, so all rows get the same value. An empty table gains the column but no
    ''' values, and an empty name writes nothing. Approval uses this to merge the queue entry's
    ''' extra columns into the stored data.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            Dim blnColExist As Boolean = False
            Dim currCol As New DataColumn
            Dim i As Integer

            For i = 0 To DSet.Tables(0).Columns.Count - 1
                If DSet.Tables(0).Columns(i).ColumnName = ItmName Then
                    blnColExist = True
                    Exit For
                End If
            Next

            If Not blnColExist Then
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            End If

            For i = 0 To DSet.Tables(0).Rows.Count - 1
                If Not ItmName = "" Then
                    DSet.Tables(0).Rows(i).Item(ItmName) = ItmVal.ToString
                End If
            Next

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Message block carried by every response. FuncAppendMessage adds to whatever it already
    ''' holds, while paths that copy a callee's element 1 replace it. No method here resets it to
    ''' this starting value, so messages stay on a reused instance.
    ''' </summary>
    Private StrErrMsg As String = "<ERRMSG></ERRMSG>"

    Private dss As DataSet
    Private dsnew As New DataSet
    Private dsobj, objds1 As New DataSet
    Private dsapp, dsby As New DataSet
    Private dsdraft As New DataSet
    Private ds As New DataSet
    Private dsHis As New DataSet
    Private dssel As New DataSet
    Private strLang As String
    ''' <summary>
    ''' True from BeginTransaction until commit or rollback. The Finally blocks of FnSetToDB and
    ''' FnDeleteFrmDB roll back while it is set, which covers exceptions and the branches that end
    ''' without deciding. FnInitPage sets it to mark an opened connection.
    ''' </summary>
    Private TxnFlag As Boolean


    ''' <summary>
    ''' Record keys from the request. The "U" fetch replaces them with the queued record's keys
    ''' before it reads the status.
    ''' </summary>
    Private Strbrid As String
    Private strprdid, stracctid As String
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String
    Private _ParentScrId As String
    Private _ParentMnuId As String
    Private _ParentXML As String

    Private objTheDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objDraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Private objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private objdal As New DAL_Locker.DAL_LCKRenwCls
    Private objBSGen As New WELNONOGEN.clsWELNONOGEN
    Private objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Private objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private objbl As New BL_Locker.BL_LCKRenwCls
    Private objsys As New DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' Loads screen data by operation tag. "M" prefers a queued copy over the stored record, "U"
    ''' reads a queued entry by primary key, "V" reads the stored record and "H" reads its history.
    ''' Any other tag leaves the Select and returns Nothing. No transaction is used, and the
    ''' connection opened here is closed in Finally.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try
            ' This local array hides the StrRet field for the rest of the method.
            Dim StrRet(2) As String
            Dim dsResult As New DataSet
            FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
            ' The connection is keyed by strUnqID, so it can only be opened after FnAssgnEvToStr.
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            Select Case strOPRTN
                Case "M"
                    Dim dsscr As New DataSet
                    Dim dsunauth As New DataSet
                    ' Rebuilds the screen tables from the snapshot, so validation sees the stamped
                    ' business date.
                    dsscr = objTheDll.FnXMLToDS(strscreenxml, "")
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, dsscr, StrErrMsg)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' Record validation in objbl. Any answer other than "-1" returns at once with
                    ' status "0" and the validator's element 1 as the message block.
                    StrLclRet = objbl.FnRecValdtn(strUnqID, XMLStr)

                    If Not StrLclRet(0) = "-1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "0"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsscr, StrErrMsg)
                        Return StrLclRet
                    End If
                    Dim dsTxnDetls As New DataSet
                    ' Looks for a queued entry for this menu and record key. This code treats "6"
                    ' as a stop that returns the current screen with message P009. It treats "0"
                    ' as nothing queued, and any other value as a queued entry whose element 1
                    ' carries its data.
                    StrRet = objuna.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, stropbrid)
                    If StrRet(0) = "6" Then
                        dsscr.Tables("TBLCONTROL").Rows(0).Item("BusnsDate") = strbusndate
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objTheDll.FNReadResource("P009", "en-US", "MSG"), "")
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsscr, StrErrMsg)
                        ' The status returned here is the lookup's "6", not "-1".
                        Return StrRet
                    ElseIf Not StrRet(0) = "0" Then
                        dsTxnDetls = objTheDll.FnXMLToDS(StrRet(1), "")
                        Dim dtUnauth As DataTable
                        dtUnauth = dsTxnDetls.Tables(0)
                        ' Row 0, column 0 of the queue result holds the queued screen XML, which
                        ' replaces the screen data.
                        dsscr = objTheDll.FnXMLToDS(CStr(dtUnauth.Rows(0).Item(0)), "")
                        If dsscr.Tables(0).Rows.Count > 0 Then
                            ' The queued copy keeps its own values, but the business date comes
                            ' from the current request.
                            dsscr.Tables("TBLCONTROL").Rows(0).Item("BusnsDate") = dsobj.Tables("TBLCONTROL").Rows(0).Item("BusnsDate")
                            ' Refreshes the record-status entity variables. The last two flags are
                            ' "N","N" on the queued-data paths and "Y","N" on the stored-record
                            ' paths.
                            objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stropbrid, "N", "N")
                            Dim dsRecSts As New DataSet
                            ' When the status lookup answers "-1", its SendToEdit, LstModBy and
                            ' LstModDt values overwrite evRecModifiedStatus, evModifiedBy and
                            ' evModifiedDate. The same block recurs on every fetch path.
                            StrLclRet = objdal.FnFetchRecStatus(strUnqID, Strbrid, strprdid, stracctid)
                            If StrLclRet(0) = "-1" Then
                                dsRecSts = objTheDll.FnXMLToDS(StrLclRet(1), "")
                                objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", CStr(dsRecSts.Tables(0).Rows(0).Item("SendToEdit")))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", CStr(dsRecSts.Tables(0).Rows(0).Item("LstModBy")))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", CStr(dsRecSts.Tables(0).Rows(0).Item("LstModDt")))
                            End If

                            dsscr = FnAssignDescrFlds(dsscr)

                            ' Task rule used throughout: AccStatus "Renewal" selects TSK_Renew,
                            ' and any other value, including an empty one, selects TSK_Renew_DSB.
                            If dsscr.Tables("LCK_tInstEnt").Rows(0).Item("AccStatus") = "Renewal" Then

                                objBSGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TSK_Renew")
                            Else
                                objBSGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TSK_Renew_DSB")
                            End If
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsscr, StrErrMsg)
                            ' Element 0 still holds the code returned by the queue lookup.
                            Return StrRet
                        End If
                    Else
                        ' Nothing is queued, so the stored record is read with the request's
                        ' branch, account and product keys.
                        Dim strGetData() As String = objdal.FnGetData(strUnqID, Strbrid, stracctid, strprdid, strOPRTN)
                        Dim dsGetData As New DataSet
                        Dim dtGetData As New DataTable
                        dsGetData = objTheDll.FnXMLToDS(strGetData(1), "")
                        If strGetData(0) = "-1" Then
                            dsGetData.Tables(0).TableName = "LCK_tInstEnt"
                            dtGetData = dsGetData.Tables(0).Copy
                            ' Replaces the request's LCK_tInstEnt with a renamed copy of the
                            ' stored record. The copy is needed because a DataTable can belong to
                            ' only one DataSet.
                            dsobj.Tables.Remove("LCK_tInstEnt")
                            dsobj.Tables.Add(dtGetData)
                            If dsobj.Tables("LCK_tInstEnt").Rows(0).Item("AccStatus") = "Renewal" Then

                                objBSGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TSK_Renew")
                            Else
                                objBSGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TSK_Renew_DSB")
                            End If
                            ' Keeps the stored expiry date in PrevExpDate, which FnCallFrmUIEvent
                            ' reads when AccStatus changes.
                            dsobj.Tables("TBLCONTROL").Rows(0).Item("PrevExpDate") = dsobj.Tables("LCK_tInstEnt").Rows(0).Item("ExpiryDt")
                            objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stropbrid, "Y", "N")
                            Dim dsRecSts As New DataSet
                            StrLclRet = objdal.FnFetchRecStatus(strUnqID, Strbrid, strprdid, stracctid)
                            If StrLclRet(0) = "-1" Then
                                dsRecSts = objTheDll.FnXMLToDS(StrLclRet(1), "")
                                objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", CStr(dsRecSts.Tables(0).Rows(0).Item("SendToEdit")))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", CStr(dsRecSts.Tables(0).Rows(0).Item("LstModBy")))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", CStr(dsRecSts.Tables(0).Rows(0).Item("LstModDt")))
                            End If
                            dsobj = FnAssignDescrFlds(dsobj)
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                            StrRet(0) = "-1"
                            Return StrRet
                        End If
                        ' Reached only when FnGetData fails. It answers "0" with message V017 over
                        ' the screen data.
                        StrRet(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objTheDll.FNReadResource("V017", "en-US", "MSG"), "")
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsscr, StrErrMsg)
                        Return StrRet
                    End If
                    ' Reached when the queued data has no rows in table 0. Element 0 keeps the
                    ' lookup code, and the message block comes from the earlier validation result.
                    StrErrMsg = StrLclRet(1)
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsscr, StrErrMsg)
                    Return StrRet

                ' Reads a queued entry by the HDU_PK_ID in TBLCONTROLDEF, without record
                ' validation. Its row 0, column 0 holds the queued screen XML, which becomes the
                ' returned data.
                Case "U"
                    strPkid = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    Dim strUnauth() As String = objuna.FnGETUnAuth(strUnqID, strPkid)
                    dsobj = objTheDll.FnXMLToDS(strUnauth(1), "")
                    Dim dsTxn As New DataSet
                    Dim strDispFld As String
                    Dim dtTxn As DataTable
                    dtTxn = dsobj.Tables(0)
                    dsTxn = objTheDll.FnXMLToDS(CStr(dtTxn.Rows(0).Item(0)), "")
                    objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stropbrid, "N", "N")
                    ' Keys are reloaded from the queued data, so the status lookup below matches
                    ' the queued record rather than the request.
                    Strbrid = dsTxn.Tables(0).Rows(0).Item("BrID")
                    stracctid = dsTxn.Tables(0).Rows(0).Item("AcctID")
                    strprdid = dsTxn.Tables(0).Rows(0).Item("PrdID")
                    Dim dsRecSts As New DataSet
                    StrLclRet = objdal.FnFetchRecStatus(strUnqID, Strbrid, strprdid, stracctid)
                    If StrLclRet(0) = "-1" Then
                        dsRecSts = objTheDll.FnXMLToDS(StrLclRet(1), "")
                        objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", CStr(dsRecSts.Tables(0).Rows(0).Item("SendToEdit")))
                        objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", CStr(dsRecSts.Tables(0).Rows(0).Item("LstModBy")))
                        objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", CStr(dsRecSts.Tables(0).Rows(0).Item("LstModDt")))
                    End If
                    If dsTxn.Tables("LCK_tInstEnt").Rows(0).Item("AccStatus") = "Renewal" Then

                        objBSGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TSK_Renew")
                    Else
                        objBSGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TSK_Renew_DSB")
                    End If
                    StrRet(0) = "-1"
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsTxn, StrErrMsg)
                    Return StrRet

                ' Validates the request, then returns only the stored LCK_tInstEnt record with
                ' descriptions added. If the read fails, it answers "0" with message P019 over the
                ' request data.
                Case "V"
                    Dim dsCopyView As New DataSet
                    Dim dtCopyView As New DataTable
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objbl.FnRecValdtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg))
                    If Not StrLclRet(0) = "-1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "0"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    Else
                        Dim strDispFld As String
                        Dim copyStrOpr As String

                        Dim strGetData() As String = objdal.FnGetData(strUnqID, Strbrid, stracctid, strprdid, strOPRTN)
                        If strGetData(0) = "-1" Then
                            dsCopyView = objTheDll.FnXMLToDS(strGetData(1), "")
                            dsCopyView.Tables(0).TableName = "LCK_tInstEnt"
                            objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stropbrid, "Y", "N")
                            Dim dsRecSts As New DataSet
                            StrLclRet = objdal.FnFetchRecStatus(strUnqID, Strbrid, strprdid, stracctid)
                            If StrLclRet(0) = "-1" Then
                                dsRecSts = objTheDll.FnXMLToDS(StrLclRet(1), "")
                                objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", CStr(dsRecSts.Tables(0).Rows(0).Item("SendToEdit")))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", CStr(dsRecSts.Tables(0).Rows(0).Item("LstModBy")))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", CStr(dsRecSts.Tables(0).Rows(0).Item("LstModDt")))
                            End If
                            dsCopyView = FnAssignDescrFlds(dsCopyView)
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCopyView, StrErrMsg)
                            StrRet(0) = "-1"
                        Else
                            StrRet(0) = "0"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objTheDll.FNReadResource("P019", "en-US", "MSG"), "")
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        End If

                    End If
                    Return StrRet


                ' Validates, then loads history by HDU_PK_ID. It returns the history with copies
                ' of the request's TBLCONTROLDEF and TBLOMTASK so the control and task tables
                ' travel with it. The history result must contain LCK_tInstEnt with a row for the
                ' task rule.
                Case "H"
                    Dim strHisdesc As String
                    Dim dshis As New DataSet
                    Dim dtHis As New DataTable
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objbl.FnRecValdtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg))
                    If Not StrLclRet(0) = "-1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "0"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet

                    Else
                        strPkid = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                        Dim strHist() As String = objdal.FnGetHist(strUnqID, strPkid)
                        If strHist(0) = "-1" Then
                            dshis = objTheDll.FnXMLToDS(strHist(1), "")
                            dtHis = dsobj.Tables("TBLCONTROLDEF").Copy
                            dshis.Tables.Add(dtHis)
                            dtHis = New DataTable
                            dtHis = dsobj.Tables("TBLOMTASK").Copy
                            dshis.Tables.Add(dtHis)
                            objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stropbrid, "Y", "N")
                            Dim dsRecSts As New DataSet
                            StrLclRet = objdal.FnFetchRecStatus(strUnqID, Strbrid, strprdid, stracctid)
                            If StrLclRet(0) = "-1" Then
                                dsRecSts = objTheDll.FnXMLToDS(StrLclRet(1), "")
                                objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", CStr(dsRecSts.Tables(0).Rows(0).Item("SendToEdit")))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", CStr(dsRecSts.Tables(0).Rows(0).Item("LstModBy")))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", CStr(dsRecSts.Tables(0).Rows(0).Item("LstModDt")))
                            End If
                            If dshis.Tables("LCK_tInstEnt").Rows(0).Item("AccStatus") = "Renewal" Then

                                objBSGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TSK_Renew")
                            Else
                                objBSGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TSK_Renew_DSB")
                            End If
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dshis, StrErrMsg)
                            StrRet(0) = "-1"
                        Else
                            StrRet(0) = "0"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objTheDll.FNReadResource("P019", "en-US", "MSG"), "")
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        End If
                        Return StrRet
                    End If

            End Select
        Catch ex As Exception
            Throw
        Finally
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Writes by operation tag. "MC" validates and either writes the record or queues it, "A"
    ''' applies a queued entry and "R" rejects it. Each branch runs in a read-committed transaction
    ''' on the connection keyed by strUnqID. Other tags return Nothing.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()
        Dim strInsUp As String
        Try
            Dim intEnvRetvalue, i As Integer
            Dim StrRetval() As String
            Dim strDispFld As String

            FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            Select Case strOPRTN
                Case "MC"
                    Dim TxnCount As Integer = 0
                    Dim strApproveFlg As String = "Y"
                    Dim ResultStatus As String = "-1"
                    Dim dsResult As New DataSet
                    objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.dalReadCommitted)
                    TxnFlag = True
                    ' Validation runs on the snapshot rebuilt from strscreenxml.
                    dsResult = objTheDll.FnXMLToDS(strscreenxml, "")
                    Dim strScr As String = objXMLMsg.FuncSetXMLString(ColnEntVar, dsResult, StrErrMsg)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    StrRetval = objbl.FnRecValdtn(strUnqID, strScr)
                    If StrRetval(0) = "-1" Then

                        ' Replaces the shared connection string. The connection is already open,
                        ' and strConn is not read again in this method.
                        strConn = objsys.GetCnStr
                        ' FnChkApprv picks the route. "0" writes straight to the record with
                        ' approve flag "Y", and any other answer goes through the queue.
                        StrRetval = objuna.FnChkApprv(strUnqID, strMnuID)

                        ' Writes use the plain serialised snapshot rather than the string built
                        ' for validation.
                        strScr = objTheDll.FnDSToXML(dsResult)
                        If StrRetval(0) = "0" Then

                            StrLclRet = objdal.FnUPDLckRenwCls(strMnuID, strUnqID, strScr, strDtTime, strUsrID, strApproveFlg, TxnCount, strOPRTN, strLang)
                            If Not StrLclRet(0) = "-1" Then
                                ResultStatus = "0"
                            End If
                        Else
                            ' With nothing queued ("0"), the record is written with flag "Y" and a
                            ' queue entry is inserted. With an entry already queued, that entry is
                            ' updated instead.
                            Dim StrUnAuth() As String = objuna.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, stropbrid)
                            If StrUnAuth(0) = "0" Then

                                StrLclRet = objdal.FnUPDLckRenwCls(strMnuID, strUnqID, strScr, strDtTime, strUsrID, strApproveFlg, TxnCount, strOPRTN, strLang)
                                If Not StrLclRet(0) = "-1" Then
                                    ResultStatus = "0"
                                End If
                                ' If no parent entry is queued, one is inserted from ParentXML,
                                ' and the own entry follows only when that insert succeeds. If a
                                ' parent entry already exists, only the own entry is inserted.
                                If _ParentMnuId <> "" Then

                                    StrLclRet = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, stropbrid)

                                    If StrLclRet(0) = "0" Then
                                        StrLclRet = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, _ParentXML)
                                        If StrLclRet(0) = "-1" Then

                                            StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                            If Not StrLclRet(0) = "-1" Then
                                                ResultStatus = "0"

                                            End If
                                        Else
                                            ' The parent insert failed, so the own entry is
                                            ' skipped and the transaction rolls back.
                                            ResultStatus = "0"

                                        End If
                                    Else
                                        StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)

                                        If Not StrLclRet(0) = "-1" Then
                                            ResultStatus = "0"

                                        End If
                                    End If

                                Else
                                    StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)

                                    If Not StrLclRet(0) = "-1" Then
                                        ResultStatus = "0"

                                    End If
                                End If
                            Else
                                ' The existing entry is overwritten with the current snapshot,
                                ' user and time. This path makes no direct record write.
                                StrLclRet = objuna.FnUpdateUnAuth(strUnqID, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, strDtTime)
                                If Not StrLclRet(0) = "-1" Then
                                    ResultStatus = "0"

                                End If


                            End If
                        End If

                        ' P001 reports a commit and E001 a rollback. Element 0 carries the outcome.
                        If ResultStatus = "-1" Then
                            objDATxn.FuncCommitTransaction(strUnqID)
                            TxnFlag = False
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objTheDll.FNReadResource("P001", "en-US", "MSG"), "")
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            TxnFlag = False
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTheDll.FNReadResource("E001", "en-US", "MSG"), "")
                        End If

                        ' Element 1 briefly holds the message block. It is copied back into
                        ' StrErrMsg and then replaced by the screen XML.
                        StrLclRet(1) = StrErrMsg


                    Else
                        ' Validation failed and nothing is decided here, so Finally rolls back the
                        ' open transaction because TxnFlag is still set.
                        ResultStatus = "0"
                        StrLclRet(1) = StrRetval(1)
                    End If

                    StrErrMsg = StrLclRet(1)
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                    StrLclRet(0) = ResultStatus
                    Return StrLclRet


                ' FnApprove answers "1" when the queued entry may be applied. Its row 0, column 0
                ' is the queued screen XML, and any further columns are queue fields.
                Case "A"

                    Dim StrAcMsg As String
                    Dim dsapp As New DataSet
                    Dim dsscr As New DataSet
                    Dim ds As New DataSet
                    Dim dsBat As New DataSet
                    Dim ApproveFlg As String = "N"
                    Dim TxnCount As Integer = 1
                    objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.dalReadCommitted)
                    TxnFlag = True
                    Dim StrTname, Strmvalue As String
                    Dim StrApprvRet As String() = objuna.FnApprove(strUnqID, strMnuID, strScrMVal, stropbrid, strUsrID, strDtTime)
                    If StrApprvRet(0) = "1" Then
                        dsapp = objTheDll.FnXMLToDS(StrApprvRet(1), "")
                        dsscr = objTheDll.FnXMLToDS(CStr(dsapp.Tables(0).Rows(0).Item(0)), "")
                        ds = dsscr.Copy
                        Dim ColCnt As Integer
                        ' Starts at column 1 to skip the XML column. Example: a result with
                        ' columns C0, C1 and C2 adds C1 and C2 to every row of table 0 of the
                        ' copy.
                        For ColCnt = 1 To dsapp.Tables(0).Columns.Count - 1
                            FnAssignToDS(ds, dsapp.Tables(0).Columns(ColCnt).ToString(), CStr(dsapp.Tables(0).Rows(0).Item(ColCnt)))
                        Next

                        strXML = objTheDll.FnDSToXML(ds)
                        ' Applies the merged data with approve flag "N" and a count of 1, then
                        ' removes the queue entry. Both calls must answer "-1" for a commit.
                        StrLclRet = objdal.FnUPDLckRenwCls(strMnuID, strUnqID, strXML, strDtTime, strUsrID, ApproveFlg, TxnCount, strOPRTN, strLang)
                        Dim StrLclRet1() As String
                        StrLclRet1 = objuna.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, stropbrid)
                        If StrLclRet(0) = "-1" And StrLclRet1(0) = "-1" Then

                            objDATxn.FuncCommitTransaction(strUnqID)
                            TxnFlag = False
                        Else

                            objDATxn.FuncRollbackTransaction(strUnqID)
                            TxnFlag = False
                            ' Forces the failure status so that the message chosen below is E014.
                            StrLclRet(0) = "0"
                        End If
                        If StrLclRet(0) = "-1" Then
                            StrAcMsg = "P003"
                        Else
                            StrAcMsg = "E014"
                        End If

                    Else
                        ' Codes 2 to 5 from FnApprove only pick a message and answer failure. No
                        ' data is changed on these paths.
                        StrLclRet(0) = "0"
                        If StrApprvRet(0) = "2" Then
                            StrAcMsg = "P014"
                        ElseIf StrApprvRet(0) = "3" Then
                            StrAcMsg = "P007"
                        ElseIf StrApprvRet(0) = "4" Then
                            StrAcMsg = "V040"
                        ElseIf StrApprvRet(0) = "5" Then
                            StrAcMsg = "P008"
                        Else
                            StrAcMsg = "E014"
                        End If

                    End If
                    ' Every path reads its message text in "en-US" and appends it as type PROCESS,
                    ' including the E014 fallback.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrAcMsg, "PROCESS", objTheDll.FNReadResource(StrAcMsg, "en-US", "MSG"), "")
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet
                Case "R"
                    ' Reject removes the queue entry, then writes the snapshot with flag "R". The
                    ' transaction commits only when both return "-1".
                    Dim RejFlag As String = "R"
                    Dim TxnCount As Integer = 0
                    objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.dalReadCommitted)
                    TxnFlag = True
                    StrLclRet = objuna.FnReject(strUnqID, strMnuID, strScrMVal, stropbrid)
                    ds = objTheDll.FnXMLToDS(strscreenxml, "")
                    strXML = objTheDll.FnDSToXML(ds)
                    If StrLclRet(0) = "-1" Then
                        StrLclRet = objdal.FnUPDLckRenwCls(strMnuID, strUnqID, strXML, strDtTime, strUsrID, RejFlag, TxnCount, strOPRTN, strLang)
                    End If
                    If StrLclRet(0) = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTheDll.FNReadResource("P004", "en-US", "MSG"), "")
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        If StrLclRet(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strUnqID)
                            TxnFlag = False
                            StrRet(0) = "-1"
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            TxnFlag = False
                        End If


                    Else
                        ' The failure leaves the transaction open, and Finally rolls it back
                        ' because TxnFlag is still set.
                        StrRet(0) = "0"
                    End If
                    ' The response is always rebuilt from the request data, replacing any earlier
                    ' element 1.
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                    StrRet(1) = StrLclRet(1)
                    Return StrRet
            End Select

        Catch ex As Exception
            Throw
        Finally
            If TxnFlag Then
                objDATxn.FuncRollbackTransaction(strUnqID)
            End If
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Applies a control event to the request data held in the ds field and returns it with status
    ''' "-1". For "CBOAccStatus" it sets the task name and adjusts the opening, expiry and
    ''' previous-value fields. For "btnHidden" it returns the data unchanged. Any other control only
    ''' gets the business date. No connection is opened and nothing is written.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal blnAllowOverride As Boolean = False)
        Try
            Dim dsResult As New DataSet
            Dim dsDets As New DataSet
            Dim strExpiryDt As String
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            FnAssgnEvToStr(xmlstr, ColnEntVar, dsobj)
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(xmlstr, dsResult, dsDets, StrErrMsg)
            If ctrlname = "CBOAccStatus" Then
                If ds.Tables("LCK_tInstEnt").Rows(0).Item("AccStatus") = "Renewal" Then

                    objBSGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TSK_Renew")
                    ' A renewal opens from the previous expiry date. Example: PrevExpDate "D1"
                    ' becomes OpeningDt "D1".
                    ds.Tables("LCK_tInstEnt").Rows(0).Item("OpeningDt") = ds.Tables("TBLCONTROL").Rows(0).Item("PrevExpDate")
                Else
                    objBSGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TSK_Renew_DSB")
                End If
                ' Records the status present before the first change. Later events keep it, except
                ' that Closure below overwrites it.
                If ds.Tables("TBLCONTROL").Rows(0).Item("PrevStatus") = "" Then
                    ds.Tables("TBLCONTROL").Rows(0).Item("PrevStatus") = ds.Tables("LCK_tInstEnt").Rows(0).Item("AccStatus")
                End If

                ' With no previous expiry date stored, the status change leaves both date fields
                ' alone.
                If ds.Tables("TBLCONTROL").Rows(0).Item("PrevExpDate") <> "" Then

                    ' Closure swaps the two dates. For example, ExpiryDt "X" with PrevExpDate "Y"
                    ' becomes ExpiryDt "Y" with PrevExpDate "X", so the value shown before the
                    ' change is kept. An empty ExpiryDt, as Renewal leaves it, keeps PrevExpDate.
                    If ds.Tables("LCK_tInstEnt").Rows(0).Item("AccStatus") = "Closure" Then
                        strExpiryDt = ds.Tables("LCK_tInstEnt").Rows(0).Item("ExpiryDt")

                        ds.Tables("LCK_tInstEnt").Rows(0).Item("ExpiryDt") = ds.Tables("TBLCONTROL").Rows(0).Item("PrevExpDate")

                        ds.Tables("TBLCONTROL").Rows(0).Item("PrevStatus") = ds.Tables("LCK_tInstEnt").Rows(0).Item("AccStatus")
                        If strExpiryDt <> "" Then ds.Tables("TBLCONTROL").Rows(0).Item("PrevExpDate") = strExpiryDt
                    Else
                        ' Any status other than Closure clears ExpiryDt, while PrevExpDate keeps
                        ' its earlier value.
                        ds.Tables("LCK_tInstEnt").Rows(0).Item("ExpiryDt") = ""


                    End If

                End If

            ElseIf ctrlname = "btnHidden" Then
                ' Returns without stamping the business date, unlike the other controls.
                StrRet(0) = "-1"
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                Return StrRet

            End If

            ' The business date comes from this request's event header.
            ds.Tables("TBLCONTROL").Rows(0).Item("BusnsDate") = dsResult.Tables(0).Rows(0).Item("evBusnsDt")
            StrRet(0) = "-1"
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
            Return StrRet


        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' For tag "D", removes the record's queued entries first and then the stored record, inside
    ''' one transaction that commits only when both answer "-1". Any other tag runs no transaction
    ''' and returns "-1" with the request data.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try
            StrRet(0) = "-1"
            FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            Dim dsDel As New DataSet
            ' Keys here come from LCK_tInstEnt, while strScrMVal was built from table 0 of the
            ' screen data.
            Dim strBrId, strprdid, StrAcctID

            dsDel = objTheDll.FnXMLToDS(strscreenxml, "")
            strBrId = dsDel.Tables("LCK_tInstEnt").Rows(0).Item("BrID")
            strprdid = dsDel.Tables("LCK_tInstEnt").Rows(0).Item("PrdID")
            StrAcctID = dsDel.Tables("LCK_tInstEnt").Rows(0).Item("AcctID")
            strXML = objTheDll.FnDSToXML(dsDel)

            Select Case strOPRTN
                Case "D"
                    objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.dalReadCommitted)
                    TxnFlag = True
                    StrLclRet = objuna.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                    If StrLclRet(0) = "-1" Then


                        StrLclRet = objdal.FnDelRenwCls(strUnqID, strMnuID, strXML, strOPRTN, CStr(strBrId), CStr(strprdid), CStr(StrAcctID), strLang)

                        If StrLclRet(0) = "-1" Then
                            ' This message text is read in the user's language strLang, whereas
                            ' the other messages here use "en-US".
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTheDll.FNReadResource("P002", strLang, "MSG"), "")
                            StrLclRet(1) = StrErrMsg

                        Else
                            StrErrMsg = StrLclRet(1)
                            ' On failure, the callee's message block is kept and the result is
                            ' marked "0", which sends it to rollback below.
                            StrLclRet(0) = "0"

                        End If

                    End If
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        TxnFlag = False
                        StrRet(0) = "0"
                    End If
            End Select
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            If TxnFlag Then
                objDATxn.FuncRollbackTransaction(strUnqID)
            End If
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Adds branch and product descriptions to row 0 of LCK_tInstEnt. The lookup uses the shared
    ''' key fields, not keys in ds, so callers must already have set Strbrid, strprdid and stracctid
    ''' for the same record. If the lookup does not answer "-1", ds comes back unchanged. The same
    ''' data set is modified and returned.
    ''' </summary>
    Private Function FnAssignDescrFlds(ds As DataSet) As DataSet
        Try
            Dim dsdesc As New DataSet
            Dim strtempret As String() = objdal.FnGetDesc(strUnqID, Strbrid, strprdid, stracctid)
            If strtempret(0) = "-1" Then
                dsdesc = objTheDll.FnXMLToDS(strtempret(1), "")
                ' DBrID stands in for all three description columns, which are added together.
                If Not ds.Tables("LCK_tInstEnt").Columns.Contains("DBrID") Then

                    ds.Tables("LCK_tInstEnt").Columns.Add("DBrID")
                    ds.Tables("LCK_tInstEnt").Columns.Add("DPrdID")
                    ds.Tables("LCK_tInstEnt").Columns.Add("DAcctID")
                End If

                ds.Tables("LCK_tInstEnt").Rows(0).Item("DBrID") = dsdesc.Tables(0).Rows(0).Item("BrName")
                ds.Tables("LCK_tInstEnt").Rows(0).Item("DPrdID") = dsdesc.Tables(0).Rows(0).Item("Prddesc")
            End If
            Return ds
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Prepares a new screen. It parses the request into a data set named DETAIL, stamps the
    ''' business date and operator branch, and sets the task name. It then fills PrdID for the menu
    ''' and BrID with the operator's branch. It always answers "-1".
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try

            Dim ds_newDs As New DataSet
            Dim StrTemp(2) As String
            Dim StrResult(2) As String
            Dim ds_res, dsupd As New DataSet
            FnAssgnEvToStr(strxml, ColnEntVar, dsobj)
            ds_newDs.DataSetName = "DETAIL"
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, ds_newDs, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(strxml, ds_res, dsupd, StrErrMsg)
            ds_newDs.Tables("TBLCONTROL").Rows(0).Item("BusnsDate") = ds_res.Tables(0).Rows(0).Item("evBusnsDt")
            ds_newDs.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = ds_res.Tables(0).Rows(0).Item("evBrId")
            If ds_newDs.Tables("LCK_tInstEnt").Rows(0).Item("AccStatus") = "Renewal" Then
                objBSGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TSK_Renew")
            Else
                objBSGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TSK_Renew_DSB")
            End If


            strConn = objBConfg.GetCnStr

            objDATxn.FuncCreateConnection(strUnqID, strConn)
            ' Here TxnFlag only marks that the connection was opened, so Finally closes it only in
            ' that case. No transaction is started.
            TxnFlag = True
            StrResult = objdal.FnGetPrdID(strUnqID, strMnuID)
            ' Takes PrdID from row 0 of table 0 of the XML returned for the menu.
            ds_newDs.Tables("LCK_tInstEnt").Rows(0).Item("PrdID") = objTheDll.FnXMLToDS(StrResult(1), "").Tables(0).Rows(0).Item("PrdID")
            ' New records default to the operator's branch from the event header.
            ds_newDs.Tables("LCK_tInstEnt").Rows(0).Item("BrID") = ds_res.Tables(0).Rows(0).Item("evBrId")
            StrTemp(0) = "-1"
            StrTemp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds_newDs, StrErrMsg)
            Return StrTemp
        Catch ex As Exception
            Throw
        Finally
            If TxnFlag Then
                objDATxn.FuncCloseConnection(strUnqID)
            End If

        End Try
    End Function


    ''' <summary>
    ''' Returns the list items for strPurpose as XML. It builds its own session key from the event
    ''' header without dropping spaces, unlike FnAssgnEvToStr. It passes empty parameter collections
    ''' and opens no connection itself.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Dim dsrtnList As New DataSet
        Dim dsInput As New DataSet
        Dim colPara As New Collection
        Dim colObj As New Collection

        Try
            objXMLMsg.FuncGetXMLString(strxml, dsInput, dsrtnList, StrErrMsg)
            strScrID = (dsInput.Tables(0).Rows(0).Item("evScrId"))
            strUsrID = (dsInput.Tables(0).Rows(0).Item("evUsrId"))
            strDtTime = dsInput.Tables(0).Rows(0).Item("evDateTime")
            strUnqID = strUsrID & strScrID & strDtTime

            dsrtnList = objsys.FnRtnListItem(strUnqID, strPurpose, colPara, colObj)
            Return objTheDll.FnDSToXML(dsrtnList)
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Writes one control instruction into TBLOMTASK: CTLID plus ENABLE, VISIBLE, READONLY,
    ''' ROWHIDE, CLEARCTL and FOCUSTOCTRL, with each flag not supplied written as an empty string.
    ''' Without IsNewDataRow it overwrites the last row, so the table must already have one. With
    ''' it, a row is appended. Example: with two rows and IsNewDataRow True, the index becomes 2,
    ''' and since a count of 2 is not above it, a third row is added and filled.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, _
                                Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, _
                                Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, _
                                Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Dim rowCntCur As Integer
        Dim newrow As DataRow
        Try
            rowCntCur = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            If (IsNewDataRow) Then
                rowCntCur = rowCntCur + 1
                If (dsTask.Tables("TBLOMTASK").Rows.Count <= rowCntCur) Then
                    newrow = dsTask.Tables("TBLOMTASK").NewRow()
                    dsTask.Tables("TBLOMTASK").Rows.Add(newrow)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(rowCntCur).Item("CTLID") = CtlID
            ' An omitted Char arrives as Nothing, which is character code 0, so only a supplied
            ' flag is written.
            If (yRnEnable <> Nothing) Then
                dsTask.Tables("TBLOMTASK").Rows(rowCntCur).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(rowCntCur).Item("ENABLE") = ""
            End If
            If (yRnVisible <> Nothing) Then
                dsTask.Tables("TBLOMTASK").Rows(rowCntCur).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(rowCntCur).Item("VISIBLE") = ""
            End If
            If (yRnReadOnly <> Nothing) Then
                dsTask.Tables("TBLOMTASK").Rows(rowCntCur).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(rowCntCur).Item("READONLY") = ""
            End If
            If (yRnRowHide <> Nothing) Then
                dsTask.Tables("TBLOMTASK").Rows(rowCntCur).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(rowCntCur).Item("ROWHIDE") = ""
            End If
            If (yRnClearCtl <> Nothing) Then
                dsTask.Tables("TBLOMTASK").Rows(rowCntCur).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(rowCntCur).Item("CLEARCTL") = ""
            End If
            ' VB treats an empty string as equal to Nothing, so an empty FocusToCtlID also writes
            ' an empty string.
            If (FocusToCtlID <> Nothing) Then
                dsTask.Tables("TBLOMTASK").Rows(rowCntCur).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(rowCntCur).Item("FOCUSTOCTRL") = ""
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function


End Class
