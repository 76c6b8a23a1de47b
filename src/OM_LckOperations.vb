' Records and maintains locker operations keyed by branch, product, account and operation ID. Each
' request arrives as screen XML, is parsed into data sets, and the reply is screen XML built by
' clsXMLMessage. FnFetchFrmDB, FnSetToDB and FnDeleteFrmDB each start by running FnAssgnEvToStr,
' which fills the instance fields the branches read, then open a connection under strUnqID that
' their Finally block closes. The evOprtnTag value selects the branch: loading for display,
' saving, approving, rejecting, drafting or deleting. When FnChkApprv does not answer "0", saves
' are also queued through TTUnAuthorized until an "A" or "R" request settles them.
Imports WELNONOFRW.FRW.TTDeveloper
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTTranlogs
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONO.DAL_WELNONO
Imports WELNONO.BL_Locker
Imports WELNONO.DAL_Locker


''' <summary>
''' Request state lives in instance fields that FnAssgnEvToStr sets and the entry methods read
''' afterwards. Two overlapping calls on one instance would therefore overwrite each other's values.
''' The helper objects below are created once per instance and reused on every call.
''' </summary>
Public Class OM_LckOperations

    Dim strXML As String
    Dim strMode As String
    Dim strScrID As String
    Dim strUsrID As String
    ''' <summary>
    ''' Operation tag taken from evOprtnTag. Every Select Case in the entry methods branches on it.
    ''' For example, "N" fetches a preview for a new record and "NC" saves it.
    ''' </summary>
    Dim strOPRTN As String
    Dim strMnuID As String
    Dim strLogDt As String
    Dim strLogDate As String
    Dim strunqDt As String
    Dim strKeyID As String
    ''' <summary>
    ''' Serialized copy of the parsed screen data set, made after the business date is written into
    ''' TBLCONTROL. Save branches parse it again and may rewrite it, for example with a reserved
    ''' LckOprId or without TBLCONTROLDEF, before it is stored or queued.
    ''' </summary>
    Dim StringXml As String
    Dim strKyFlds As String
    ''' <summary>
    ''' Record key in the form BrID|PrdID|AcctID|LckOprId, for example "01|LK|1001|7". It identifies
    ''' the queue entry in every TTUnAuthorized call and the draft in FnInsertDraft.
    ''' </summary>
    Dim strScrMVal As String
    ''' <summary>
    ''' Name of the first table of the parsed screen. All key columns are read from that table.
    ''' </summary>
    Dim strTblName As String
    Dim strConn As String
    ''' <summary>
    ''' Connection key made of the user ID, the menu ID and the event time with its spaces removed.
    ''' Every objDATxn and data-layer call in one request passes it, so the open, transaction,
    ''' commit and close calls all address the same connection.
    ''' </summary>
    Dim strUnqID As String
    ''' <summary>
    ''' HDU_PK_ID from TBLCONTROLDEF. It keys FnGETUnAuth and the draft calls FnGetDraft,
    ''' FnUpdateDraft and FnDeleteDraft.
    ''' </summary>
    Dim strpkid As String
    Dim intretval As Integer
    Dim colParam As Collection
    Dim ColnEntVar() As Collection
    Dim dsobj As New DataSet
    Dim retval() As String
    Dim tranmode1 As Boolean
    Dim tranmode2 As Boolean
    ''' <summary>
    ''' Reply pair for the public methods: element 0 holds the status ("-1" on success) and element
    ''' 1 holds the XML. Because it is a field, it keeps its values between calls until a method
    ''' sets them again.
    ''' </summary>
    Dim StrRet(2) As String
    ''' <summary>
    ''' Scratch pair for the results of the business, data and queue layers, in the same status/XML
    ''' layout as StrRet.
    ''' </summary>
    Dim StrLclRet(2) As String
    ''' <summary>
    ''' True while a transaction is open; in FnInitPage it marks an open connection instead. The
    ''' Finally blocks check it, so an exception or an early exit that skipped the commit or
    ''' rollback still rolls back or closes.
    ''' </summary>
    Dim TxnFlag As Boolean = False
    Dim StrOprBrID As String
    Dim strDispFlds As String
    Dim objBbkConfig As New CBS_Config
    ''' <summary>
    ''' Message list. FuncAppendMessage adds entries to it and FuncSetXMLString writes it into the
    ''' reply XML.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
    ''' <summary>
    ''' Event values parsed from the request: user, menu, screen, operation tag, time, branch,
    ''' language and business date. They are always read from its first row.
    ''' </summary>
    Dim dscoln As New DataSet
    Dim objBL As New BL_LckOperations
    Dim objDAL As New DAL_LckOperations
    Dim objthedll As New StrManip
    Dim objDATxn As New DAComCon
    Dim objDraft As New DAL_Draft
    Dim objXMLMsg As New clsXMLMessage
    Dim objDALBS As New clsWELNONO
    Dim objSeqGen As New DAComCon_SeqCreator
    Dim objBSGen As New clsWELNONOGEN

    Dim objBConfg As New CBS_Config
    Dim objuna As New TTUnAuthorized
    Dim ObjWELNONO As New clsWELNONO
    Dim objtll As New StrManip
    Dim objsys As New clsWELNONO
    Dim stredit As String
    Dim strhispkid As String

    Dim ds As New DataSet
    Dim dsun As New DataSet

    Dim str As String
    Dim str1() As String
    Dim dsmod As New DataSet
    Dim dt As New DataTable
    Dim strauth() As String
    Dim dssel As New DataSet
    Dim strsel() As String

    Dim strhis() As String
    Dim dshis As New DataSet
    Dim dsTmp As New DataSet

    Dim retvalhis() As String
    Dim retvalun() As String
    Dim retvaldr() As String
    ''' <summary>
    ''' Combined outcome of the several writes in one save branch. FnSetToDB sets it to "-1" on
    ''' entry, each failing step sets it to "0", and that value decides between commit and rollback.
    ''' </summary>
    Dim strretval As String
    Dim app As String
    Dim sedit As String
    Dim inthist As Integer
    Dim LoprId As String

    Dim resbol() As String
    Dim strsdxml As String
    Dim strchkapp() As String
    Dim dsOM As New DataSet
    Dim ds1 As New DataSet
    Dim strapp As String
    Dim strtest() As String
    Dim dsapp As New DataSet
    Dim msgid As String
    Dim dsnew As New DataSet

    Dim strlang As String
    Dim StrMsgParam As String
    Dim strerrmsg1 As String

    ''' <summary>
    ''' Reads data for display and writes nothing. The tag selects the branch: "N" previews a new
    ''' record, "M" loads a record to modify, "U" loads a queued record, "V" views, "H" shows
    ''' history and "G" loads a draft. Exceptions are rethrown after Finally closes the connection.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try
            Dim Brid, Prid, Acid As Object

            ' This must run first. It replaces dsobj with the parsed screen and sets strOPRTN,
            ' strUnqID, strTblName and the other fields that the branches below rely on.
            FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
            ' ''Database connection opening

            strhispkid = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            ' The key is read from the submitted row before branching, and the "M" and "V" lookups
            ' use these values. The first row of the record table must therefore carry BrID,
            ' PrdID, AcctID and LckOprId.
            Brid = dsobj.Tables(strTblName).Rows(0)("BrID")
            Prid = dsobj.Tables(strTblName).Rows(0)("PrdID")
            Acid = dsobj.Tables(strTblName).Rows(0)("AcctID")
            LoprId = dsobj.Tables(strTblName).Rows(0)("LckOprId")
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            Select Case strOPRTN
                Case "N"

                    objBL.ScrXmlCaption = _ScrXmlCaption
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    ' FnRecValdtn returns "-1" when the screen passes validation. Any other status
                    ' carries the error messages in element 1, and those become the message list
                    ' of the reply.
                    StrLclRet = objBL.FnRecValdtn(XMLStr)
                    If (StrLclRet(0) <> "-1") Then
                        ' On a validation failure, the business date from the event values is
                        ' written into TBLCONTROL before the screen is rebuilt together with the
                        ' errors.
                        dsobj.Tables("TBLCONTROL").Rows(0)("BusnsDate") = dscoln.Tables(0).Rows(0)("evBusnsDt")
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        StrRet(0) = "0"
                        StrRet(1) = StrLclRet(1)
                    Else
                        ' Fills LckOprId with the value GetNextValue gives for "LOpr" and does not
                        ' store it. The number is only reserved at "NC" by FnSetLOprID, which
                        ' reports through P010 when the two values differ.
                        dsobj.Tables(strTblName).Rows(0)("LckOprId") = FnGenerateLOprID(strUnqID, "LOpr")
                        objDAL.ScrXmlSchema = _ScrXmlSchema
                        XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        StrRet(0) = "-1"
                        StrRet(1) = XMLStr
                    End If
                Case "M"

                    dsun = New DataSet
                    ds = New DataSet
                    ' "M" validates the serialized screen held in StringXml. The later queue and
                    ' record replies are likewise built into ds and dsmod, not into dsobj.
                    ds = objthedll.FnXMLToDS(StringXml, "")

                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                    StrLclRet = objBL.FnRecValdtn(XMLStr)

                    If (StrLclRet(0) <> "-1") Then
                        dsobj.Tables("TBLCONTROL").Rows(0)("BusnsDate") = dscoln.Tables(0).Rows(0)("evBusnsDt")
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                        StrRet(0) = "0"
                        StrRet(1) = StrLclRet(1)
                    Else
                        ' The record passed validation, so the queue is checked for this key. "6"
                        ' adds message P009, "0" means nothing is queued and the saved record is
                        ' read, and any other status returns the queued XML. StrRet(0) keeps that
                        ' status, except on the "0" path, which sets "-1".
                        StrRet = objuna.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID)
                        If (StrRet(0) = "6") Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objthedll.FNReadResource("P009", strlang, "MSG"), "")
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                        ElseIf (StrRet(0) <> "0") Then

                            ' The queue reply wraps the record: the first cell of its first table
                            ' holds the record XML, which is parsed again into ds.
                            dsun = objthedll.FnXMLToDS(StrRet(1), "")
                            ds = objthedll.FnXMLToDS(dsun.Tables(0).Rows(0)(0), "")

                            If (ds.Tables(0).Rows.Count > 0) Then

                                ' Refreshes the record-status entity values. The queued paths ("M"
                                ' with a queue entry, and "U") pass "N","N", while the paths that
                                ' read the saved table ("M", "V" and "H") pass "Y","N".
                                objsys.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrID, "N", "N")
                                Dim dsstatus = New DataSet
                                ' When the status lookup succeeds, SendToEdit, LstModBy and
                                ' LstModDt fill evRecModifiedStatus, evModifiedBy and
                                ' evModifiedDate. When it fails, the entity values stay as
                                ' FnReturnRecStatusEnt left them. The same pattern repeats in the
                                ' other branches.
                                StrLclRet = objDAL.FnFetchRecStatus(strUnqID, ds.Tables(strTblName).Rows(0)("BrID"), ds.Tables(strTblName).Rows(0)("PrdID"), ds.Tables(strTblName).Rows(0)("AcctID"), ds.Tables(strTblName).Rows(0)("LckOprId"))
                                If (StrLclRet(0) = "-1") Then
                                    dsstatus = objthedll.FnXMLToDS(StrLclRet(1), "")
                                    objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsstatus.Tables(0).Rows(0)("SendToEdit"))
                                    objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsstatus.Tables(0).Rows(0)("LstModBy"))
                                    objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsstatus.Tables(0).Rows(0)("LstModDt"))
                                End If
                                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                            End If
                        Else

                            dsmod = New DataSet
                            ' Reads the saved record by its key and then adds copies of the
                            ' request's TBLCONTROLDEF and TBLCONTROL. Copy() is needed because a
                            ' DataTable can belong to only one DataSet, and adding the original
                            ' table would throw.
                            str1 = objDAL.Fngetdata(Brid, Prid, Acid, strUnqID, LoprId)
                            dsmod = objthedll.FnXMLToDS(str1(1), "")
                            dt = dsobj.Tables("TBLCONTROLDEF").Copy()
                            dsmod.Tables.Add(dt)
                            dt = New DataTable
                            dt = dsobj.Tables("TBLCONTROL").Copy()
                            dsmod.Tables.Add(dt)
                            objsys.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrID, "Y", "N")
                            Dim dsstatus = New DataSet
                            StrLclRet = objDAL.FnFetchRecStatus(strUnqID, dsmod.Tables(strTblName).Rows(0)("BrID"), dsmod.Tables(strTblName).Rows(0)("PrdID"), dsmod.Tables(strTblName).Rows(0)("AcctID"), dsmod.Tables(strTblName).Rows(0)("LckOprId"))
                            If (StrLclRet(0) = "-1") Then
                                dsstatus = objthedll.FnXMLToDS(StrLclRet(1), "")
                                objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsstatus.Tables(0).Rows(0)("SendToEdit"))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsstatus.Tables(0).Rows(0)("LstModBy"))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsstatus.Tables(0).Rows(0)("LstModDt"))
                            End If
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsmod, StrErrMsg)
                            StrRet(0) = "-1"
                        End If
                    End If
                Case "U"


                    ' Loads the queued record by HDU_PK_ID. dsobj is replaced by the queue reply,
                    ' whose first cell holds the record XML that becomes dsun and the reply body.
                    strpkid = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    strauth = objuna.FnGETUnAuth(strUnqID, strpkid)
                    dsobj = objthedll.FnXMLToDS(strauth(1), "")
                    dsun = objthedll.FnXMLToDS(dsobj.Tables(0).Rows(0)(0), "")
                    objsys.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrID, "N", "N")
                    Dim dsstatus = New DataSet
                    StrLclRet = objDAL.FnFetchRecStatus(strUnqID, dsun.Tables(strTblName).Rows(0)("BrID"), dsun.Tables(strTblName).Rows(0)("PrdID"), dsun.Tables(strTblName).Rows(0)("AcctID"), dsun.Tables(strTblName).Rows(0)("LckOprId"))
                    If (StrLclRet(0) = "-1") Then
                        dsstatus = objthedll.FnXMLToDS(StrLclRet(1), "")
                        objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsstatus.Tables(0).Rows(0)("SendToEdit"))
                        objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsstatus.Tables(0).Rows(0)("LstModBy"))
                        objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsstatus.Tables(0).Rows(0)("LstModDt"))
                    End If

                    StrRet(0) = "-1"
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsun, StrErrMsg)

                Case "V"


                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption

                    ' The screen is validated first, and on failure the validation reply is
                    ' returned at once. The Finally block still closes the connection.
                    StrLclRet = objBL.FnRecValdtn(objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg))
                    If StrLclRet(0) <> "-1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    objDAL.ScrXmlSchema = _ScrXmlSchema

                    ' A failed view lookup passes its own status and messages through in StrRet.
                    strsel = objDAL.FnViewOperations(Brid, Prid, Acid, LoprId, strUnqID, strlang)

                    If (strsel(0) <> "-1") Then

                        StrErrMsg = strsel(1)
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        StrRet(0) = strsel(0)


                    Else
                        dssel = objthedll.FnXMLToDS(strsel(1), "")
                        ' Only TBLCONTROLDEF is added to the view reply, whereas "M" and "H" also
                        ' add TBLCONTROL.
                        dt = dsobj.Tables("TBLCONTROLDEF").Copy()
                        dssel.Tables.Add(dt)
                        objsys.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrID, "Y", "N")
                        Dim dsstatus = New DataSet
                        StrLclRet = objDAL.FnFetchRecStatus(strUnqID, dssel.Tables(strTblName).Rows(0)("BrID"), dssel.Tables(strTblName).Rows(0)("PrdID"), dssel.Tables(strTblName).Rows(0)("AcctID"), dssel.Tables(strTblName).Rows(0)("LckOprId"))
                        If (StrLclRet(0) = "-1") Then
                            dsstatus = objthedll.FnXMLToDS(StrLclRet(1), "")
                            objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsstatus.Tables(0).Rows(0)("SendToEdit"))
                            objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsstatus.Tables(0).Rows(0)("LstModBy"))
                            objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsstatus.Tables(0).Rows(0)("LstModDt"))
                        End If

                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dssel, StrErrMsg)
                        StrRet(0) = "-1"
                    End If


                Case "H"
                    objDAL.ScrXmlSchema = _ScrXmlSchema
                    ' History is looked up by HDU_PK_ID (strhispkid, read at the start of the
                    ' method), not by the record key.
                    strhis = objDAL.FnGetHist(strUnqID, strhispkid, strlang)

                    If (strhis(0) <> "-1") Then

                        StrErrMsg = strhis(1)
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        StrRet(0) = strhis(0)

                    Else

                        dshis = objthedll.FnXMLToDS(strhis(1), "")
                        dt = dsobj.Tables("TBLCONTROLDEF").Copy()
                        dshis.Tables.Add(dt)
                        dt = New DataTable
                        dt = dsobj.Tables("TBLCONTROL").Copy()
                        dshis.Tables.Add(dt)
                        objsys.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrID, "Y", "N")
                        Dim dsstatus = New DataSet
                        StrLclRet = objDAL.FnFetchRecStatus(strUnqID, dshis.Tables(strTblName).Rows(0)("BrID"), dshis.Tables(strTblName).Rows(0)("PrdID"), dshis.Tables(strTblName).Rows(0)("AcctID"), dshis.Tables(strTblName).Rows(0)("LckOprId"))
                        If (StrLclRet(0) = "-1") Then
                            dsstatus = objthedll.FnXMLToDS(StrLclRet(1), "")
                            objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsstatus.Tables(0).Rows(0)("SendToEdit"))
                            objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsstatus.Tables(0).Rows(0)("LstModBy"))
                            objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsstatus.Tables(0).Rows(0)("LstModDt"))
                        End If

                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dshis, StrErrMsg)
                        StrRet(0) = "-1"
                        Return StrRet
                    End If

                Case "G"
                    Dim ds1 As New DataSet
                    Dim dsnew As New DataSet
                    Dim retvaldr() As String

                    strpkid = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    ' The draft reply nests the saved screen in its first cell. HDU_PK_ID is
                    ' written back from the request because FnAssgnEvToStr takes strpkid from it,
                    ' and the later "GF" update and "GC" delete use that key.
                    retvaldr = objDraft.FnGetDraft(strUnqID, strpkid)
                    ds1 = objthedll.FnXMLToDS(retvaldr(1), "")
                    dsnew = objthedll.FnXMLToDS(ds1.Tables(0).Rows(0)(0), "")
                    dsnew.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strpkid
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsnew, StrErrMsg)
                    StrRet(0) = "-1"

            End Select
            ' For a tag not matched above, StrRet is returned as earlier code on this instance
            ' left it.
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            ' Runs on every exit, including the early returns in "V" and "H" and any rethrown
            ' exception, so the connection opened under strUnqID is always closed.
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Writes changes, with one transaction per request. "NC"/"GC" insert, "MC" modifies, "A"
    ''' approves, "R" rejects, and "NF"/"GF" save drafts. Each branch decides its own commit or
    ''' rollback; the Finally block rolls back only when TxnFlag is still True. AllowOverride is
    ''' forwarded to the data layer unchanged.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()
        Try
            ' strretval and StrRet(0) are fields, so both are reset to success here. The steps
            ' below set strretval only to "0".
            strretval = "-1"
            StrRet(0) = "-1"
            FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            Select Case strOPRTN

                Case "NC", "GC"
                    XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)

                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption

                    ' Validation runs before any transaction is opened. On failure, nothing is
                    ' written and the reply carries the validation messages.
                    StrLclRet = objBL.FnRecValdtn(XMLStr)

                    If (StrLclRet(0) = "-1") Then

                        ds = objthedll.FnXMLToDS(StringXml, "")

                        ' The approval check runs before the transaction starts. "0" inserts with
                        ' app "Y", sedit "N", inthist 1 and adds no queue entry. Any other value
                        ' inserts with app "N", sedit "Y", inthist 0 and then adds a queue entry.
                        strchkapp = objuna.FnChkApprv(strUnqID, strMnuID)
                        objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                        TxnFlag = True

                        ' Reserves the operation ID inside the transaction. Example: the row
                        ' carries 7 from the "N" preview but the sequence now yields 8. Because 7
                        ' <> 8, the row gets 8, StringXml and strScrMVal are rebuilt, and P010
                        ' reports the new ID.
                        LoprId = FnSetLOprID(strUnqID, "LOpr")
                        If (ds.Tables(0).Rows(0)("LckOprId") <> LoprId) Then
                            ds.Tables(0).Rows(0)("LckOprId") = LoprId
                            StringXml = objthedll.FnDSToXML(ds)
                            ' strScrMVal is rebuilt so that the queue entry is keyed by the
                            ' reserved ID and not by the previewed one.
                            strScrMVal = ds.Tables(strTblName).Rows(0)("BrID") + "|" + ds.Tables(strTblName).Rows(0)("PrdID") + "|" + ds.Tables(strTblName).Rows(0)("AcctID") + "|" + ds.Tables(strTblName).Rows(0)("LckOprId")
                            ' Reads the LckOprId caption from ScrXmlCaption and passes it twice,
                            ' joined by "|", into the P010 resource text. The new ID is then
                            ' appended after it.
                            StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, strTblName, "LckOprId")
                            StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam + "|" + StrMsgParam, objthedll.FNReadResource("P010", strlang, "MSG"))
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", StrMsgParam + " " + LoprId, "")
                        End If
                        dsnew = New DataSet

                        objDAL.ScrXmlSchema = _ScrXmlSchema
                        strXML = objthedll.FnDSToXML(ds)
                        If strchkapp(0) = "0" Then
                            app = "Y"
                            sedit = "N"
                            inthist = 1

                            ' A successful insert adds P020; a failed insert sets strretval to
                            ' "0", which leads to a rollback below.
                            StrLclRet = objDAL.FnInsLockerOprtns(strUnqID, strXML, strLogDt, strUsrID, app, sedit, inthist, strMnuID, strOPRTN, strlang, AllowOverride, strchkapp(0))
                            If (StrLclRet(0) <> "-1") Then
                                strretval = "0"
                            Else
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P020", "PROCESS", objthedll.FNReadResource("P020", strlang, "MSG"), "")
                            End If
                        Else


                            app = "N"
                            sedit = "Y"
                            inthist = 0

                            StrLclRet = objDAL.FnInsLockerOprtns(strUnqID, strXML, strLogDt, strUsrID, app, sedit, inthist, strMnuID, strOPRTN, strlang, AllowOverride, strchkapp(0))
                            If (StrLclRet(0) <> "-1") Then
                                strretval = "0"
                            Else
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", strlang, "MSG"), "")
                            End If
                            ' With a parent menu set, the parent's queue entry for the same key is
                            ' checked. If there is none ("0"), one is inserted from ParentXML, and
                            ' this screen's entry is added only after that succeeds. If the parent
                            ' entry already exists, only this screen's entry is added. Any failed
                            ' insert sets strretval to "0".
                            If (_ParentMnuId <> "") Then
                                StrLclRet = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrID)
                                If StrLclRet(0) = "0" Then
                                    StrLclRet = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrID, strDispFlds, strUsrID, strLogDate, _ParentXML)
                                    If (StrLclRet(0) = "-1") Then
                                        StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFlds, strUsrID, strLogDate, StringXml)
                                        If (StrLclRet(0) <> "-1") Then
                                            strretval = "0"
                                        End If
                                    Else
                                        strretval = "0"
                                    End If
                                Else
                                    StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFlds, strUsrID, strLogDate, StringXml)
                                    If (StrLclRet(0) <> "-1") Then
                                        strretval = "0"
                                    End If
                                End If
                            Else
                                StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFlds, strUsrID, strLogDate, StringXml)
                                If (StrLclRet(0) <> "-1") Then
                                    strretval = "0"
                                End If
                            End If

                        End If
                        ' "GC" saves a draft as a record, so the draft under HDU_PK_ID is deleted
                        ' in the same transaction. A failed delete adds P027 and rolls back the
                        ' whole insert.
                        If (strOPRTN = "GC") Then

                            StrLclRet = objDraft.FnDeleteDraft(strUnqID, strpkid)
                            If StrLclRet(0) <> "-1" Then
                                strretval = "0"
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "ERROR", objthedll.FNReadResource("P027", strlang, "MSG"), "")
                            End If
                        End If
                        If (strretval = "-1") Then
                            objDATxn.FuncCommitTransaction(strUnqID)
                            TxnFlag = False
                            StrRet(0) = "-1"
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            TxnFlag = False
                            StrRet(0) = "0"
                            StrLclRet(0) = "0"
                        End If

                    Else
                        StrErrMsg = StrLclRet(1)
                    End If

                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                    ' The caller gets StrLclRet: the validation's status when it failed, "0" after
                    ' a rollback, else that of the last call made in this branch, "-1".
                    Return StrLclRet

                Case "MC"

                    ' "MC" validates the serialized screen, not dsobj. A valid record is written
                    ' according to the approval check and the queue state.
                    ds = objthedll.FnXMLToDS(StringXml, "")
                    strsdxml = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)


                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    resbol = objBL.FnRecValdtn(strsdxml)
                    If (resbol(0) = "-1") Then

                        strConn = objBConfg.GetCnStr
                        strchkapp = objuna.FnChkApprv(strUnqID, strMnuID)
                        objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                        TxnFlag = True

                        ds = objthedll.FnXMLToDS(StringXml, "")
                        ' Removes TBLCONTROLDEF and rewrites StringXml, so the XML sent to
                        ' FnUPDopertions and to the queue calls below carries no control
                        ' definition.
                        ds.Tables.Remove("TBLCONTROLDEF")
                        StringXml = objthedll.FnDSToXML(ds)
                        ' "0" from FnChkApprv updates the table row directly, with sedit "N" and
                        ' inthist 0, and adds no queue entry.
                        If (strchkapp(0) = "0") Then

                            stredit = "N"
                            inthist = 0
                            ds = objthedll.FnXMLToDS(StringXml, "")
                            strXML = objthedll.FnDSToXML(ds)

                            StrLclRet = objDAL.FnUPDopertions(strUnqID, strXML, strLogDt, strUsrID, AllowOverride, stredit, inthist, strMnuID, strOPRTN, strlang, strchkapp(0))
                            If StrLclRet(0) <> "-1" Then
                                strretval = "0"
                            End If


                        Else

                            stredit = "Y"
                            inthist = 0

                            ' Approval is needed. If nothing is queued for the key ("0"), the row
                            ' is updated with sedit "Y" and a queue entry is added the same way as
                            ' for "NC", including the parent rule. If an entry is already queued,
                            ' only its XML is replaced by FnUpdateUnAuth and the table row is left
                            ' unchanged.
                            retval = objuna.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID)
                            If (retval(0) = "0") Then
                                ds = objthedll.FnXMLToDS(StringXml, "")
                                strXML = objthedll.FnDSToXML(ds)
                                StrLclRet = objDAL.FnUPDopertions(strUnqID, strXML, strLogDt, strUsrID, AllowOverride, stredit, inthist, strMnuID, strOPRTN, strlang, strchkapp(0))
                                If StrLclRet(0) <> "-1" Then
                                    strretval = "0"
                                End If
                                If (_ParentMnuId <> "") Then
                                    StrLclRet = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrID)
                                    If StrLclRet(0) = "0" Then

                                        StrLclRet = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrID, strDispFlds, strUsrID, strLogDate, _ParentXML)
                                        If (StrLclRet(0) = "-1") Then
                                            StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFlds, strUsrID, strLogDate, StringXml)
                                            If (StrLclRet(0) <> "-1") Then
                                                strretval = "0"
                                            End If
                                        Else
                                            strretval = "0"
                                        End If
                                    Else

                                        StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFlds, strUsrID, strLogDate, StringXml)
                                        If (StrLclRet(0) <> "-1") Then
                                            strretval = "0"
                                        End If
                                    End If
                                Else
                                    StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFlds, strUsrID, strLogDate, StringXml)
                                    If (StrLclRet(0) <> "-1") Then
                                        strretval = "0"
                                    End If
                                End If
                            Else


                                StrLclRet = objuna.FnUpdateUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFlds, StringXml, strUsrID, strLogDate)
                                If StrLclRet(0) <> "-1" Then
                                    strretval = "0"

                                End If


                            End If
                        End If
                        ' P001 reports a commit, and E001 with status "0" a rollback.
                        If (strretval = "-1") Then
                            objDATxn.FuncCommitTransaction(strUnqID)
                            TxnFlag = False
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", strlang, "MSG"), "")
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            TxnFlag = False
                            StrRet(0) = "0"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objthedll.FNReadResource("E001", strlang, "MSG"), "")
                        End If
                        StrLclRet(1) = StrErrMsg
                    Else
                        StrErrMsg = resbol(1)
                        ' Validation failed, so no transaction was opened. The reply carries the
                        ' validation messages with status "0".
                        StrRet(0) = "0"
                    End If

                Case "A"

                    ' Approval writes the record with sedit "N" and inthist 1.
                    stredit = "N"
                    inthist = 1

                    objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True

                    strchkapp = objuna.FnApprove(strUnqID, strMnuID, strScrMVal, StrOprBrID, strUsrID, strLogDate)
                    ' Status "1" means FnApprove returned the queued record, with the record XML
                    ' in its first cell. Codes 2 to 5 only pick a message and run no commit or
                    ' rollback here. TxnFlag stays True, so Finally rolls the transaction back.
                    ' Only a commit answers "-1".
                    StrRet(0) = "0"
                    If (strchkapp(0) = "1") Then
                        dsOM = objthedll.FnXMLToDS(strchkapp(1), "")
                        ds1 = objthedll.FnXMLToDS(dsOM.Tables(0).Rows(0)(0), "")
                        ds = ds1.Copy()
                        Dim I As Integer
                        ' Starting at 1 skips column 0, which holds the record XML. Every other
                        ' queue column is added to ds's first table as a string column whose
                        ' default is that value, which also fills the rows already present.
                        For I = 1 To dsOM.Tables(0).Columns.Count - 1
                            FnAssignToDS(ds, dsOM.Tables(0).Columns(I).ToString(), dsOM.Tables(0).Rows(0)(I))
                        Next

                        objDAL.ScrXmlSchema = _ScrXmlSchema
                        ' The update is built from the submitted screen, parsed again from
                        ' StringXml, and passes strchkapp(0), here "1", as the approval code.
                        ds = objthedll.FnXMLToDS(StringXml, "")
                        strXML = objthedll.FnDSToXML(ds)
                        StrLclRet = objDAL.FnUPDopertions(strUnqID, strXML, strLogDt, strUsrID, AllowOverride, stredit, inthist, strMnuID, strOPRTN, strlang, strchkapp(0))

                        ' P003 is chosen only when the queue entry was deleted. The commit check
                        ' below also needs the update's status.
                        retvalun = objuna.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID)

                        If (retvalun(0) = "-1") Then
                            msgid = "P003"
                        Else
                            msgid = "E001"
                        End If
                        ' The record update and the queue deletion commit together or not at all.
                        ' A rollback gives E001.
                        If StrLclRet(0) = "-1" And retvalun(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strUnqID)
                            TxnFlag = False
                            StrRet(0) = "-1"
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            TxnFlag = False
                            msgid = "E001"
                        End If
                    ElseIf (strchkapp(0) = "2") Then
                        msgid = "P014"

                    ElseIf (strchkapp(0) = "3") Then
                        msgid = "P007"

                    ElseIf (strchkapp(0) = "4") Then
                        msgid = "V040"

                    ElseIf (strchkapp(0) = "5") Then
                        msgid = "P008"

                    End If
                    ' The chosen msgid is looked up in the resource text for the user's language
                    ' and appended as a PROCESS entry, including E001.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, msgid, "PROCESS", objthedll.FNReadResource(msgid, strlang, "MSG"), "")
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)

                ' Saves a new draft keyed by menu, record key and branch, in a ReadUncommitted
                ' transaction. P005 marks success and P026 failure, and StrRet(0) keeps the draft
                ' layer's status.
                Case "NF"

                    Dim dsdraft As New DataSet
                    objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadUncommitted)
                    TxnFlag = True

                    StrRet = objDraft.FnInsertDraft(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFlds, StringXml, strUsrID, strLogDate)

                    If StrRet(0) = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strlang, "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsdraft, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "ERROR", objthedll.FNReadResource("P026", strlang, "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsdraft, StrErrMsg)
                    End If
                    ' Commit and rollback follow the draft layer's status alone, so a draft save
                    ' involves only that one write.
                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        TxnFlag = False
                    End If

                ' Updates the draft found by HDU_PK_ID with the current screen, using the same
                ' P005/P026 messages and the same commit rule as "NF".
                Case "GF"
                    Dim dsdraft As New DataSet

                    objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadUncommitted)
                    TxnFlag = True

                    StrRet = objDraft.FnUpdateDraft(strUnqID, strpkid, strDispFlds, StringXml, strUsrID, strLogDate)
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strlang, "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsdraft, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "ERROR", objthedll.FNReadResource("P026", strlang, "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsdraft, StrErrMsg)
                    End If
                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        TxnFlag = False
                    End If


                ' Rejection removes the queue entry with FnReject and writes the record with edit
                ' flag "R", history 0 and approval code "R". Both calls must return "-1" for P004
                ' and a commit; otherwise E001 is added and the transaction is rolled back.
                Case "R"
                    Dim RejHist As Integer = 0
                    Dim dsReject As New DataSet

                    objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True

                    StrLclRet = objuna.FnReject(strUnqID, strMnuID, strScrMVal, StrOprBrID)
                    If StrLclRet(0) <> "-1" Then
                        strretval = "0"
                    End If

                    Dim RejFlag As String = "R"
                    dsReject = objthedll.FnXMLToDS(StringXml, "")
                    strXML = objthedll.FnDSToXML(dsReject)
                    StrLclRet = objDAL.FnUPDopertions(strUnqID, strXML, strLogDt, strUsrID, AllowOverride, RejFlag, RejHist, strMnuID, strOPRTN, strlang, "R")
                    If StrLclRet(0) <> "-1" Then
                        strretval = "0"
                    End If
                    If strretval = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", strlang, "MSG"), "")
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        objDATxn.FuncCommitTransaction(strUnqID)
                        TxnFlag = False
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objthedll.FNReadResource("E001", strlang, "MSG"), "")
                        StrLclRet(1) = StrErrMsg
                        StrRet(0) = "0"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        TxnFlag = False
                    End If

            End Select
            ' Every branch that does not return early ends here. The reply XML is rebuilt from
            ' dsobj with all messages gathered in StrErrMsg, and StrRet(0) carries the status the
            ' branch left.
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            ' Covers exceptions and the "A" codes 2 to 5, which leave the transaction open.
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strUnqID)
            End If
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function


    ''' <summary>
    ''' Round-trips the screen: it parses the XML against the schema, rebuilds it and returns status
    ''' "-1" without any database access. A parse failure surfaces as an exception from
    ''' clsXMLMessage.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal blnAllowOverride As Boolean = False)
        Dim ds As New DataSet
        Dim StrEventRet(2) As String

        objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)

        StrEventRet(0) = "-1"
        StrEventRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
        Return StrEventRet
    End Function

    ''' <summary>
    ''' Prepares a fresh screen. It fills OprBrID, BrID and BusnsDate from the event values and
    ''' PrdID from the product lookup for the menu, then returns status "-1". TxnFlag marks the open
    ''' connection here, so Finally closes it only when the close at the end was skipped.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal blnAllowOverride As Boolean = False) As String()

        Try
            Dim StrLclRet(2) As String
            dsobj = New DataSet
            Dim PrdRetVal(2) As String
            FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)

            Dim dsprdid As New DataSet
            Dim dsbrid As New DataSet
            ' The first call parses the screen into dsobj again, using the schema. The second puts
            ' the event values into dsbrid, whose first row supplies evBrId and evBusnsDt.
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsobj, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(XMLStr, dsbrid, dsprdid, StrErrMsg)

            dsobj.Tables("TBLCONTROL").Rows(0)("OprBrID") = dsbrid.Tables(0).Rows(0)("evBrId")
            strConn = objBbkConfig.GetCnStr

            objDATxn.FuncCreateConnection(strUnqID, strConn)
            TxnFlag = True

            'FOR OBTAINING PRDID
            PrdRetVal = objDAL.FnGetPrdID(strUnqID, strMnuID)

            ' The product ID is the PrdID of the first row of the lookup reply for this menu. The
            ' table name LCK_tOperations is written out here, while the fetch methods use
            ' strTblName.
            dsobj.Tables("LCK_tOperations").Rows(0)("PrdID") = objthedll.FnXMLToDS(PrdRetVal(1), "").Tables(0).Rows(0)("PrdID")
            dsobj.Tables("LCK_tOperations").Rows(0)("BrID") = dsbrid.Tables(0).Rows(0)("evBrId")
            dsobj.Tables("TBLCONTROL").Rows(0)("BusnsDate") = dsbrid.Tables(0).Rows(0)("evBusnsDt")
            StrLclRet(0) = "-1"
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)


            objDATxn.FuncCloseConnection(strUnqID)
            TxnFlag = False
            Return StrLclRet

        Catch ex As Exception
            Throw
        Finally
            If TxnFlag = True Then
                objDATxn.FuncCloseConnection(strUnqID)
            End If
        End Try
    End Function
    ''' <summary>
    ''' Returns the list items for strPurpose as XML. It builds its own strUnqID from evUsrId,
    ''' evMnuId and the event time without spaces, and opens no connection itself. strScrID is set
    ''' from evMnuId here, whereas FnAssgnEvToStr reads evScrId.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Dim dsxml As DataSet
        Dim DSret As DataSet
        Dim dsGLB As New DataSet
        Try

            dsxml = New DataSet
            objXMLMsg.FuncGetXMLString(strxml, dsGLB, dsxml, StrErrMsg)
            strUsrID = dsGLB.Tables(0).Rows(0)("evUsrId")
            strScrID = dsGLB.Tables(0).Rows(0)("evMnuId")
            strunqDt = dsGLB.Tables(0).Rows(0)("evDateTime")
            strunqDt = Replace(strunqDt, " ", "")
            strUnqID = strUsrID + strScrID + strunqDt
            DSret = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, Nothing, Nothing)
            Return (objthedll.FnDSToXML(DSret))

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reads the next value of the sequence named by strPurpose through GetNextValue only;
    ''' FnSetLOprID adds the SetNextValue step. If the reply has no table or no row, the function
    ''' ends without Return and so returns Nothing.
    ''' </summary>
    Public Function FnGenerateLOprID(ByVal strunqid As String, ByVal strPurpose As String) As String
        Dim ds As New DataSet
        Dim dsSeq As New DataSet
        Dim XMLSeq As String
        Try
            ds = New DataSet
            dsSeq = New DataSet
            With objSeqGen
                XMLSeq = .GetNextValue(strunqid, strPurpose, "")
            End With
            ds = objthedll.FnXMLToDS(XMLSeq, "")
            If ds.Tables.Count > 0 Then
                If ds.Tables(0).Rows.Count > 0 Then
                    Return ds.Tables(0).Rows(0)("Value")
                End If
            End If
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Gets the next value with GetNextValue, passes it to SetNextValue, and returns the Value from
    ''' that second reply. "NC"/"GC" store this value as the operation ID. It has no Return when the
    ''' first reply has no rows, in which case it returns Nothing.
    ''' </summary>
    Public Function FnSetLOprID(ByVal strunqid As String, ByVal strPurpose As String) As String
        Dim ds As New DataSet
        Dim dsSeq As New DataSet
        Dim XMLSeq As String
        Try

            ds = New DataSet
            dsSeq = New DataSet
            With objSeqGen
                XMLSeq = .GetNextValue(strunqid, strPurpose, "")
            End With

            ds = objthedll.FnXMLToDS(XMLSeq, "")
            If ds.Tables.Count > 0 Then
                If ds.Tables(0).Rows.Count > 0 Then
                    XMLSeq = objSeqGen.SetNextValue(strunqid, ds.Tables(0).Rows(0)("Value"), strPurpose, "", "")
                    dsSeq = objthedll.FnXMLToDS(XMLSeq, "")
                    Return dsSeq.Tables(0).Rows(0)("Value")
                End If
            End If
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Handles tag "D" under one transaction. It deletes the queued entries for the key first and
    ''' the table record after, and commits only when both succeed. The key values come from table
    ''' LCK_tOperations of the serialized screen.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXmlMsg As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try
            Dim Brid, Prid, Acid, LoprId As Object

            Dim dsdel As DataSet

            StrRet(0) = "-1"
            FnAssgnEvToStr(strXmlMsg, ColnEntVar, dsobj)
            'Database connection opening
            objDATxn.FuncCreateConnection(strUnqID, strConn)

            dsdel = New DataSet
            dsdel = objthedll.FnXMLToDS(StringXml, "")

            Brid = dsdel.Tables("LCK_tOperations").Rows(0)("BrID")
            Prid = dsdel.Tables("LCK_tOperations").Rows(0)("PrdID")
            Acid = dsdel.Tables("LCK_tOperations").Rows(0)("AcctID")
            LoprId = dsdel.Tables("LCK_tOperations").Rows(0)("LckOprId")

            strXML = objthedll.FnDSToXML(dsdel)


            Select Case strOPRTN
                Case "D"

                    objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True

                    ' If removing the queued entries fails, the record delete is skipped and the
                    ' failing status leads to a rollback.
                    StrLclRet = objuna.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strlang)
                    If StrLclRet(0) = "-1" Then

                        StrLclRet = objDAL.FnDelLockerOperations(strUnqID, strMnuID, strXML, strOPRTN, Brid, Prid, Acid, LoprId, strlang)

                        If StrLclRet(0) = "-1" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objthedll.FNReadResource("P002", strlang, "MSG"), "")
                            StrLclRet(1) = StrErrMsg

                        Else
                            ' The data layer's messages replace the message list, so the reply
                            ' shows why the delete failed.
                            StrErrMsg = StrLclRet(1)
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
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strUnqID)
            End If
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Parses the request twice: once against the screen schema into Coln and DS, and once into
    ''' dscoln for the event values. It expects the first table to hold BrID, PrdID, AcctID,
    ''' LckOprId and DAcctID in row 0, and TBLCONTROLDEF to hold HDU_PK_ID. A missing table, column
    ''' or row throws, and the exception is rethrown.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            DS = New DataSet
            Dim dsEmpty As New DataSet
            objXMLMsg.FuncGetXMLString(strXML, Coln, DS, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(strXML, dscoln, dsEmpty, StrErrMsg)
            strUsrID = dscoln.Tables(0).Rows(0)("evUsrId")
            strScrID = dscoln.Tables(0).Rows(0)("evScrId")
            strOPRTN = dscoln.Tables(0).Rows(0)("evOprtnTag")
            strMnuID = dscoln.Tables(0).Rows(0)("evMnuId")
            strLogDt = dscoln.Tables(0).Rows(0)("evDateTime")
            strLogDate = dscoln.Tables(0).Rows(0)("evDateTime")
            strunqDt = dscoln.Tables(0).Rows(0)("evDateTime")
            strunqDt = Replace(strunqDt, " ", "")
            strTblName = DS.Tables(0).TableName
            ' Built from the column names themselves, so when those columns exist it is always
            ' "BrID|PrdID|AcctID|LckOprId".
            strKyFlds = DS.Tables(0).Columns("BrID").ColumnName & "|" & DS.Tables(0).Columns("PrdID").ColumnName & "|" & DS.Tables(0).Columns("AcctID").ColumnName & "|" & DS.Tables(0).Columns("LckOprId").ColumnName
            ' Joins the key values with "|". For example, "01", "LK", "1001" and "7" give
            ' "01|LK|1001|7".
            strScrMVal = DS.Tables(strTblName).Rows(0)("BrID") + "|" + DS.Tables(strTblName).Rows(0)("PrdID") + "|" + DS.Tables(strTblName).Rows(0)("AcctID") + "|" + DS.Tables(strTblName).Rows(0)("LckOprId")
            StrOprBrID = dscoln.Tables(0).Rows(0)("evBrId")
            strDispFlds = DS.Tables(strTblName).Rows(0)("DAcctID")
            strlang = dscoln.Tables(0).Rows(0)("evUsrBrwLang")
            ' The business date is written before serialization, so StringXml includes it.
            DS.Tables("TBLCONTROL").Rows(0)("BusnsDate") = dscoln.Tables(0).Rows(0)("evBusnsDt")
            StringXml = objthedll.FnDSToXML(DS)
            strConn = objBConfg.GetCnStr
            ' Example: user "U1", menu "M5" and event time "12 30" give "U1M51230".
            strUnqID = strUsrID + strMnuID + strunqDt
            strpkid = DS.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Sets INNERTEXT on every entity item named ItemName, not just the first. When Append is True,
    ''' the value is appended to the old one instead.
    ''' </summary>
    Private Function FnChangeColValues(ByVal ItemName As String, ByVal ItemValue As String, Optional ByVal Append As Boolean = False)
        Try
            Dim CtrlVal As Object
            Dim I As Integer

            ' Items of a VB Collection cannot be replaced by key, so INNERTEXT is removed and
            ' added again. With Append, the old text and the new value are joined with +.
            For I = 0 To UBound(ColnEntVar)
                If ColnEntVar(I)("NAME") = ItemName Then
                    CtrlVal = ColnEntVar(I)("INNERTEXT")
                    ColnEntVar(I).Remove("INNERTEXT")
                    If Append = True Then
                        ColnEntVar(I).Add(CtrlVal + ItemValue, "INNERTEXT")
                    Else
                        ColnEntVar(I).Add(ItemValue, "INNERTEXT")
                    End If
                End If
            Next

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Adds a string column named ItmName to the first table, with ItmVal as its default value, so
    ''' rows already in the table take that value. A name already present in the table makes
    ''' Columns.Add throw, and the exception is rethrown.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            Dim colnew As New DataColumn
            colnew.ColumnName = ItmName
            colnew.DataType = System.Type.GetType("System.String")
            colnew.DefaultValue = ItmVal.ToString
            DSet.Tables(0).Columns.Add(colnew)
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Schema used to parse the screen XML. It is passed to FuncGetXMLString and to the business
    ''' and data layers, so it has to be set before any entry method runs.
    ''' </summary>
    Private _ScrXmlSchema As String
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property
    ''' <summary>
    ''' Captions passed to validation and read for the P010 message when the saved operation ID
    ''' differs from the previewed one.
    ''' </summary>
    Private _ScrXmlCaption As String
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property

    Private _ParentScrId As String
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property

    ''' <summary>
    ''' When not empty, saves that add a new queue entry ("NC", "GC" and "MC" with nothing queued)
    ''' first make sure the parent menu has a queue entry for the same key, built from ParentXML.
    ''' </summary>
    Private _ParentMnuId As String
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set
    End Property

    ''' <summary>
    ''' Screen XML stored in the parent menu's queue entry when one is created during a save.
    ''' </summary>
    Private _ParentXML As String
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property
End Class
