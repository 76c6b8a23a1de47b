' Serves a locker-type entry screen. Each public call takes an XML request and unpacks it through
' FnAssgnEvToStr into entity variables, a DataSet and string fields. It then opens a connection
' keyed by a user-screen-time id and uses the operation tag to fetch, save, approve, reject, draft
' or delete the record. A save either writes the record at once or, when FnChkApprv asks for
' approval, also queues it in the unauthorized list kept through objuna, which approve and reject
' later clear. Writes run in a transaction tracked by TxnFlag, and each Finally block closes the
' connection and rolls back a transaction still open. Results come back as a string array: index 0
' holds a status and index 1 the response XML with the appended messages.
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Data
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.DAL_WELNONO
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports TTDataAccess.FRW.TTConfig
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONO.BL_Locker
Imports WELNONO.DAL_Locker
Imports WELNONOFRW.FRW.TTSeqCreator

''' <summary>
''' All working state lives in instance fields that FnAssgnEvToStr fills and the branches read, so
''' it runs first in every call. Fields such as StrRet, StrErrMsg and ds keep their values from one
''' call to the next on the same instance.
''' </summary>
Public Class OM_LckTypeEnt
#Region "Variable Declaration"
    ''' <summary>
    ''' Message container that branches extend with FuncAppendMessage and embed in the response XML;
    ''' some paths replace it outright with an error text from the validator or the data layer.
    ''' </summary>
    Private StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Dim objdal As New Dal_LckTypeEnt
    Dim objxmlmsg As New clsXMLMessage
    Dim objsys As New clsWELNONO
    Dim objWELNONOGEN As New clsWELNONOGEN
    Dim objdraft As New DAL_Draft
    Dim objuna As New TTUnAuthorized
    ''' <summary>
    ''' Holds connections and transactions under the strunqid key; FnFetchFrmDB, FnSetToDB and
    ''' FnDeleteFrmDB open a connection through it and close it in Finally.
    ''' </summary>
    Dim objdatxn As New DAComCon
    Dim objthedll As New StrManip
    Dim objconfig As New CBS_Config
    Dim objbl As New BL_LckTypeEnt
    Dim objWELNONO As New clsWELNONO
    ''' <summary>
    ''' Source of generated codes for FuncGenCode and FuncGenCodeChk.
    ''' </summary>
    Dim objSeqGen As New DAComCon_SeqCreator
    ''' <summary>
    ''' Shared result array with three slots: index 0 carries the status and index 1 the response
    ''' XML. A branch that writes neither returns the values an earlier call left.
    ''' </summary>
    Dim StrRet(2) As String
    ''' <summary>
    ''' Receives each inner call's result, and most paths test its index 0 against "-1" for success;
    ''' the inner calls return new arrays that replace it.
    ''' </summary>
    Dim StrLclRet(2) As String
    ''' <summary>
    ''' Plain XML of the parsed request DataSet, written by FnAssgnEvToStr and rewritten in NC and
    ''' GC when the key changes; this is the text stored in the unauthorized list and in drafts.
    ''' </summary>
    Dim strscreenxml As String
    Dim strconn As String
    ''' <summary>
    ''' User id, screen id and date-time joined; objdatxn finds this request's connection and
    ''' transaction by it.
    ''' </summary>
    Dim strunqid As String
    Dim stredit As String
    Dim struniqueid As String
    ''' <summary>
    ''' Operation tag from evOprtnTag that picks the Select Case branch.
    ''' </summary>
    Dim strmode As String
    Dim strCrtdBy As String
    Dim strDtTime As String
    ''' <summary>
    ''' LckTypeID value of the record, used to address it in the unauthorized list.
    ''' </summary>
    Dim strScrMVal As String
    Dim strScrID As String
    Dim strUsrID As String
    Dim strKyFlds As String
    ''' <summary>
    ''' HDU_PK_ID from TBLCONTROLDEF, the row id used for unauthorized, history and draft entries.
    ''' </summary>
    Dim strPKID As String
    Dim strTblName As String
    Dim strMnuID As String
    Dim strxml As String
    ''' <summary>
    ''' Entity variables filled by FuncGetXMLString; FnChngEntColValues edits them and
    ''' FuncSetXMLString writes them back into each response.
    ''' </summary>
    Dim colnEntVar() As Collection
    Dim strLang As String
    ''' <summary>
    ''' Operating branch from evBrId, passed to the lookups and writes together with the key.
    ''' </summary>
    Dim stropbrid As String
    ''' <summary>
    ''' DataSet of the current request, replaced by each FnAssgnEvToStr call; mode U replaces it
    ''' with the stored unauthorized entry.
    ''' </summary>
    Dim dsnew As New DataSet
    Dim dsobj As New DataSet
    Dim dsdraft As New DataSet
    Dim ds As New DataSet
    Dim dsHis As New DataSet
    Dim dssel As New DataSet
    Dim dsun As New DataSet
    Dim dt As New DataTable
    ''' <summary>
    ''' Display value stored with unauthorized and draft entries; it holds the same LckTypeID value
    ''' as strScrMVal.
    ''' </summary>
    Dim strdispfld As String
    ''' <summary>
    ''' True from FuncBeginTransaction until the matching commit or rollback; the Finally blocks
    ''' roll back only while it is still True.
    ''' </summary>
    Dim TxnFlag As Boolean
    Dim StrMsgParam As String
    Dim strerrmsg1 As String
#End Region
    ''' <summary>
    ''' Read side of the screen. N hands out the next LckTypeID, M and V load an existing record (M
    ''' first looks for a pending change), U loads a pending change by its row id, H loads history
    ''' and G loads a draft. Status "-1" means data was returned and "1" carries a validation or
    ''' lookup message; M can also return the unauthorized-list status as it came back.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try
            Dim strvalue As String
            'Call Function to Assign Each Element of Entity Variables to the respective Variables
            Call FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            ' Key taken from the request before any branch replaces dsobj, so M, V and H look up
            ' the value the user entered.
            strvalue = dsobj.Tables(strTblName).Rows(0)("LckTypeID")
            ' The connection is registered under strunqid and closed in Finally on every path,
            ' including the early returns.
            objdatxn.FuncCreateConnection(strunqid, strconn)
            Select Case strmode
                Case "N"
                    ' Mode N overwrites the incoming key with the sequence generator's next
                    ' LCKTYPENT value for this branch; FuncGenCode returns Nothing when the
                    ' generator's XML has no row.
                    dsobj.Tables(strTblName).Rows(0)("LckTypeID") = FuncGenCode(strunqid, "LCKTYPENT", stropbrid)
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    StrRet(0) = "-1"
                    StrRet(1) = XMLStr
                Case "M"
                    ' M works from strscreenxml, the snapshot FnAssgnEvToStr made of the request,
                    ' rather than from dsobj.
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    ' In the fetch branches a "-1" from FnRecValdtn is the refusal case: V002 is
                    ' built with the LckTypeID caption as its parameter, and status "1" is
                    ' returned without reading anything.
                    If StrLclRet(0) = "-1" Then
                        StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, "LCK_tTypeEnt", "LckTypeID")
                        strerrmsg1 = objthedll.FNReadResource("V002", strLang, "MSG")
                        Dim StrMsgParamval As String
                        StrMsgParamval = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", StrMsgParamval, "")
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Return StrLclRet
                    End If
                    ' Asks whether this menu already holds a pending change for the key in this
                    ' branch. "0" means none, "6" gets message P009, and other values carry the
                    ' pending entry.
                    StrRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                    ' With "6" the message is appended, and the method falls through to return
                    ' StrRet with status "6" and the request data.
                    If StrRet(0) = "6" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objthedll.FNReadResource("P009", strLang, "MSG"), "")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    ElseIf StrRet(0) <> "0" Then
                        ' The result is XML whose first cell holds the stored screen XML, so it is
                        ' parsed twice, and the pending entry is shown instead of the stored
                        ' record. If the inner data has no rows, StrRet is returned as
                        ' FnFetchFrmUnAuth gave it.
                        dsun = objthedll.FnXMLToDS(StrRet(1), "")
                        ds = objthedll.FnXMLToDS(CType(dsun.Tables(0).Rows(0)(0), String), "")
                        If ds.Tables(0).Rows.Count > 0 Then
                            ' The last two flags differ between paths: "N","N" for pending,
                            ' history and unauthorized data, "Y","N" when the record comes from
                            ' Fngetdata.
                            Call objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                            Dim dsstate As New DataSet
                            ' When FnFetchRecStat returns "1", its SendToEdit, LstModBy and
                            ' LstModDt become evRecModifiedStatus, evModifiedBy and
                            ' evModifiedDate. On any other status those variables keep what the
                            ' request had.
                            StrLclRet = objdal.FnFetchRecStat(strunqid, strvalue, stropbrid)
                            If StrLclRet(0) = "1" Then
                                dsstate = objthedll.FnXMLToDS(StrLclRet(1), "")
                                objWELNONOGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", CType(dsstate.Tables(0).Rows(0)("SendToEdit"), String))
                                objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", CType(dsstate.Tables(0).Rows(0)("LstModBy"), String))
                                objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", CType(dsstate.Tables(0).Rows(0)("LstModDt"), String))
                            End If
                            ' StrRet(0) keeps the status FnFetchFrmUnAuth returned, the value that
                            ' chose this path.
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            Return StrRet
                        End If
                    Else
                        ' For Fngetdata any status other than "1" means the record was found; "1"
                        ' leads to message V017.
                        Dim dsfetch() As String = objdal.Fngetdata(strScrID, strunqid, strvalue, stropbrid)
                        Dim dsTmp As New DataSet
                        If dsfetch(0) <> "1" Then
                            dsTmp = objthedll.FnXMLToDS(dsfetch(1), "")
                            ' A copy is needed because a DataTable can belong to only one DataSet,
                            ' so adding dsobj's own TBLCONTROLDEF would throw; the copy carries
                            ' the request's control data into the response.
                            dt = dsobj.Tables("TBLCONTROLDEF").Copy
                            dsTmp.Tables.Add(dt)
                            Call objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                            Dim dstemp As New DataSet
                            StrLclRet = objdal.FnFetchRecStat(strunqid, strvalue, stropbrid)
                            If StrLclRet(0) = "1" Then
                                dstemp = objthedll.FnXMLToDS(StrLclRet(1), "")
                                objWELNONOGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", CType(dstemp.Tables(0).Rows(0)("SendToEdit"), String))
                                objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", CType(dstemp.Tables(0).Rows(0)("LstModBy"), String))
                                objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", CType(dstemp.Tables(0).Rows(0)("LstModDt"), String))
                            End If
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsTmp, StrErrMsg)
                            StrRet(0) = "-1"
                            Return StrRet
                        Else
                            StrRet(0) = "1"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"), "")
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            Return StrRet
                        End If
                    End If
                Case "U"
                    ' U takes the unauthorized row id from the request and drops the rest of
                    ' dsobj, replacing it with the stored entry.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    Dim dsfetch() As String = objuna.FnGETUnAuth(strunqid, strPKID)
                    dsobj = objthedll.FnXMLToDS(dsfetch(1), "")
                    ' Same two-level parse as in M: the first cell of the stored entry holds the
                    ' screen XML.
                    dsun = objthedll.FnXMLToDS(CType(dsobj.Tables(0).Rows(0)(0), String), "")
                    strvalue = CType(dsun.Tables("LCK_tTypeEnt").Rows(0)("LckTypeID"), String)
                    ' strScrMVal switches to the pending record's key so that FnReturnRecStatusEnt
                    ' works on that record rather than on the request.
                    strScrMVal = strvalue
                    Call objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                    strvalue = CType(dsun.Tables("LCK_tTypeEnt").Rows(0)("LckTypeID"), String)
                    Dim dsstate As New DataSet
                    StrLclRet = objdal.FnFetchRecStat(strunqid, strvalue, stropbrid)
                    If StrLclRet(0) = "1" Then
                        dsstate = objthedll.FnXMLToDS(StrLclRet(1), "")
                        objWELNONOGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", CType(dsstate.Tables(0).Rows(0)("SendToEdit"), String))
                        objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", CType(dsstate.Tables(0).Rows(0)("LstModBy"), String))
                        objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", CType(dsstate.Tables(0).Rows(0)("LstModDt"), String))
                    End If
                    StrRet(0) = "-1"
                    ' The response is the pending record itself, with status "-1".
                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsun, StrErrMsg)
                Case "V"
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    ' V validates dsobj directly, wrapped back into an entity message, with the
                    ' same "-1" refusal rule as M.
                    StrLclRet = objbl.FnRecValdtn(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg))
                    If StrLclRet(0) = "-1" Then
                        StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, "LCK_tTypeEnt", "LckTypeID")
                        strerrmsg1 = objthedll.FNReadResource("V002", strLang, "MSG")
                        Dim StrMsgParamval As String
                        StrMsgParamval = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", StrMsgParamval, "")
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    ' Same found test as M: anything but "1" is a hit, but on "1" the message is
                    ' P019 rather than V017.
                    Dim dsfetch() As String = objdal.Fngetdata(strScrID, strunqid, strvalue, stropbrid)
                    If dsfetch(0) <> "1" Then
                        dssel = objthedll.FnXMLToDS(dsfetch(1), "")
                        dt = dsobj.Tables("TBLCONTROLDEF").Copy
                        dssel.Tables.Add(dt)
                        Call objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                        Dim dstemp As New DataSet
                        StrLclRet = objdal.FnFetchRecStat(strunqid, strvalue, stropbrid)
                        If StrLclRet(0) = "1" Then
                            dstemp = objthedll.FnXMLToDS(StrLclRet(1), "")
                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", CType(dstemp.Tables(0).Rows(0)("SendToEdit"), String))
                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", CType(dstemp.Tables(0).Rows(0)("LstModBy"), String))
                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", CType(dstemp.Tables(0).Rows(0)("LstModDt"), String))
                        End If
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dssel, StrErrMsg)
                        StrRet(0) = "-1"
                        Return StrRet
                    Else
                        StrRet(0) = "1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"), "")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrRet
                    End If
                Case "H"
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    StrLclRet = objbl.FnRecValdtn(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg))
                    If StrLclRet(0) = "-1" Then
                        StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, "LCK_tTypeEnt", "LckTypeID")
                        strerrmsg1 = objthedll.FNReadResource("V002", strLang, "MSG")
                        Dim StrMsgParamval As String
                        StrMsgParamval = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", StrMsgParamval, "")
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Return StrLclRet
                    End If
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    ' History is looked up by the row id HDU_PK_ID, not by the key; FnFetchRecStat
                    ' still uses the key in strvalue.
                    Dim dsfetch() As String = objdal.FnGetHist(strunqid, strPKID)
                    If dsfetch(0) <> "1" Then
                        dsHis = objthedll.FnXMLToDS(dsfetch(1), "")
                        dt = dsobj.Tables("TBLCONTROLDEF").Copy
                        dsHis.Tables.Add(dt)
                        Call objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                        Dim dstemp As New DataSet
                        StrLclRet = objdal.FnFetchRecStat(strunqid, strvalue, stropbrid)
                        If StrLclRet(0) = "1" Then
                            dstemp = objthedll.FnXMLToDS(StrLclRet(1), "")
                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", CType(dstemp.Tables(0).Rows(0)("SendToEdit"), String))
                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", CType(dstemp.Tables(0).Rows(0)("LstModBy"), String))
                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", CType(dstemp.Tables(0).Rows(0)("LstModDt"), String))
                        End If
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsHis, StrErrMsg)
                        StrRet(0) = "-1"
                        Return StrRet
                    Else

                        StrRet(0) = "1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"), "")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrRet
                    End If
                Case "G"
                    Dim dsResult As New DataSet
                    ' G loads a draft by its row id; the draft's first cell holds the screen XML
                    ' that NF or GF saved.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    Dim strdraft() As String = objdraft.FnGetDraft(strunqid, strPKID)
                    dsdraft = objthedll.FnXMLToDS(strdraft(1), "")
                    dsResult = objthedll.FnXMLToDS(CType(dsdraft.Tables(0).Rows(0)(0), String), "")
                    ' The request's row id is written back into the loaded TBLCONTROLDEF, so a
                    ' later GF or GC request names the same draft.
                    dsResult.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsResult, StrErrMsg)
                    StrRet(0) = "-1"
            End Select
            ' Modes not listed fall through here and return StrRet as earlier calls left it.
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            objdatxn.FuncCloseConnection(strunqid)
        End Try
    End Function
    ''' <summary>
    ''' Write side. NC and GC save a new record (GC from a draft, deleting the draft afterwards), MC
    ''' saves a change, A approves and R rejects a pending change, and NF and GF save or update a
    ''' draft. Each branch runs in one ReadCommitted transaction that commits only when its steps
    ''' report "-1". NC and GC return StrLclRet; the other branches return StrRet, whose XML is
    ''' rebuilt from the request at the end.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()
        Try
            Dim StrResultStatus As String
            Dim StrReturnXML As String 'Variable holds Return XML
            Dim StrActionType As String
            Dim nRecs As Integer
            Dim StrMsgCode As String = Nothing
            Dim StrApprvRet() As String
            Dim StrChkRet() As String
            Dim StrUnAuthRet() As String
            Dim ctr As Int32
            ' StrResultStatus stays "-1" while every step succeeds. Any step that returns something
            ' other than "-1" sets it to "0", and the commit below then becomes a rollback.
            StrResultStatus = "-1"
            ' The MC, A and R branches set StrRet(0) to another value when they refuse the request
            ' or roll back; otherwise it keeps this "-1".
            StrRet(0) = "-1"
            ' Must run before the connection opens, since it sets strunqid, strconn and strmode.
            Call FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)


            objdatxn.FuncCreateConnection(strunqid, strconn)

            Select Case strmode


                Case "NC", "GC"
                    Dim StrStatusFwd As String
                    Dim strStatusrev As String
                    StrStatusFwd = "N"
                    strStatusrev = "Y"
                    ' NC and GC rebuild ds from the request snapshot so the key can be rewritten
                    ' and the record serialized without touching dsobj.
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' Here "-1" from FnRecValdtn means the record passed and the save goes on; "1"
                    ' gives V002, and any other status returns the validator's own message.
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    If StrLclRet(0) = "-1" Then
                        objdatxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommitted)
                        TxnFlag = True

                        ' The sequence generator checks the entered key and may supply a
                        ' replacement. Example: the user enters "X" and the generator returns
                        ' Changed "1" with Value "Y"; the row, strscreenxml and strScrMVal all
                        ' switch to "Y", and P010 ends with " : Y".
                        struniqueid = FuncGenCodeChk(strunqid, CType(ds.Tables(0).Rows(0)("LckTypeID"), String), "LCKTYPENT", stropbrid)
                        If (ds.Tables(0).Rows(0)("LckTypeID") <> struniqueid) Then
                            ds.Tables(0).Rows(0)("LckTypeID") = struniqueid
                            strscreenxml = objthedll.FnDSToXML(ds)
                            strScrMVal = CType(ds.Tables(0).Rows(0)("LckTypeID"), String)
                            Dim stramsg As String = clsXMLMessage.FnReadCaption(_ScrXmlCaption, strTblName, "LckTypeID")
                            ' The caption goes in twice, joined by "|", to fill two parameters of
                            ' the P010 text.
                            stramsg = clsXMLMessage.FnAssgnMsgParam(stramsg & "|" & stramsg, objthedll.FNReadResource("P010", strLang, "MSG"))
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", stramsg & " : " & struniqueid, "")
                        End If
                        ' FnChkApprv "0" means no approval step, so the record is written already
                        ' approved. Any other value writes it unapproved and queues it in the
                        ' unauthorized list.
                        StrRet = objuna.FnChkApprv(strunqid, strMnuID)

                        If StrRet(0) = "0" Then

                            dsnew = ds.Copy
                            ' Remove throws ArgumentException if TBLCONTROLDEF or TBLOMTASK is
                            ' missing, so the request must hold both tables.
                            dsnew.Tables.Remove("TBLCONTROLDEF")
                            dsnew.Tables.Remove("TBLOMTASK")
                            strxml = objthedll.FnDSToXML(dsnew)
                            ' FnAssignToDS adds new columns, so the request must not already have
                            ' LSTAPPRVDBY or LSTAPPRVDDT. The direct insert passes "Y","N" and a
                            ' count of 1, against "N","Y" and 0 on the queued path.
                            Call FnAssignToDS(ds, "LSTAPPRVDBY", "Auto")
                            Call FnAssignToDS(ds, "LSTAPPRVDDT", strDtTime)
                            StrReturnXML = objthedll.FnDSToXML(ds)
                            StrLclRet = objdal.FnInsertAstMst(strunqid, strMnuID, StrReturnXML, strDtTime, strUsrID, "Y", "N", 1, strmode, strLang, AllowOverride)
                            If StrLclRet(0) = "-1" Then
                                ' P020 marks the direct save; the queued path appends P006
                                ' instead.
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P020", "PROCESS", objthedll.FNReadResource("P020", strLang, "MSG"), "")
                            End If
                            If StrLclRet(0) <> "-1" Then
                                StrResultStatus = "0"
                            End If

                        Else

                            dsnew = ds.Copy
                            dsnew.Tables.Remove("TBLCONTROLDEF")
                            dsnew.Tables.Remove("TBLOMTASK")
                            strxml = objthedll.FnDSToXML(dsnew)
                            ' The queued path writes the record without the two control tables.
                            StrReturnXML = objthedll.FnDSToXML(dsnew)
                            StrLclRet = objdal.FnInsertAstMst(strunqid, strMnuID, StrReturnXML, strDtTime, strUsrID, StrStatusFwd, strStatusrev, 0, strmode, strLang, AllowOverride)
                            If StrLclRet(0) = "-1" Then
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", strLang, "MSG"), "")
                            End If
                            If StrLclRet(0) <> "-1" Then
                                StrResultStatus = "0"
                            End If
                            ' With a parent menu set, the parent must also hold a pending entry
                            ' for this key. If it has none, the parent's entry is inserted from
                            ' _ParentXML first and this screen's entry only if that worked, so a
                            ' failed parent insert fails the save. If the parent already has one,
                            ' only this screen's entry is added.
                            If _ParentMnuId <> "" Then
                                StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid)
                                If StrLclRet(0) = "0" Then
                                    StrLclRet = objuna.FnInsertUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, _ParentXML)
                                    If StrLclRet(0) = "-1" Then
                                        StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                        If StrLclRet(0) <> "-1" Then
                                            StrResultStatus = "0"
                                        End If
                                    Else
                                        StrResultStatus = "0"
                                    End If
                                Else
                                    StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                    If StrLclRet(0) <> "-1" Then
                                        StrResultStatus = "0"
                                    End If
                                End If
                            Else
                                StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)

                                If StrLclRet(0) <> "-1" Then
                                    StrResultStatus = "0"
                                End If
                            End If
                        End If
                        If strmode = "GC" Then

                            ' GC removes the draft it was built from, identified by the request's
                            ' HDU_PK_ID; a failure rolls back the whole save and appends P027.
                            StrLclRet = objdraft.FnDeleteDraft(strunqid, strPKID)
                            If StrLclRet(0) <> "-1" Then
                                StrResultStatus = "0"
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P027", "validation", objthedll.FNReadResource("P027", strLang, "MSG"), "")
                            End If
                        End If

                        If StrResultStatus = "-1" Then
                            objdatxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                            StrRet(0) = "-1"
                        Else
                            objdatxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                            StrRet(0) = "0"
                            ' Needed because this branch returns StrLclRet, whose index 0 would
                            ' otherwise still hold the last inner call's status.
                            StrLclRet(0) = "0"
                        End If

                    ElseIf StrLclRet(0) = "1" Then
                        StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, "LCK_tTypeEnt", "LckTypeID")
                        strerrmsg1 = objthedll.FNReadResource("V002", strLang, "MSG")
                        Dim StrMsgParamval As String
                        StrMsgParamval = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", StrMsgParamval, "")
                        StrLclRet(0) = "1"
                    Else
                        StrErrMsg = StrLclRet(1)
                        ' After a validator refusal with SecAmtChk "Y", evTASKNAME goes back to
                        ' TSK_ENB, the value FnCallFrmUIEvent sets for "Y".
                        If dsobj.Tables(0).Rows(0)("SecAmtChk") = "Y" Then
                            objWELNONOGEN.FnChngEntColValues(colnEntVar, "evTASKNAME", "TSK_ENB")
                        End If
                    End If
                    ' This branch returns StrLclRet, not StrRet. Its first element is the status
                    ' of the validation when it refused, "0" after a rollback, else that of the
                    ' last call made above, "-1". Its second element is the response XML built
                    ' from dsobj.
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet

                Case "MC"
                    nRecs = 0
                    ' stredit "Y" and nRecs 0 go to FnUpdAstMSt for an edit; A passes "N" and 1,
                    ' and R passes "R" and 0.
                    stredit = "Y"
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    Dim strmodxml As String = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' MC goes on when FnRecValdtn returns "1"; "-1" gives V002, and any other
                    ' value returns the validator's message with status "0".
                    StrChkRet = objbl.FnRecValdtn(strunqid, strmodxml)
                    If StrChkRet(0) = "1" Then
                        objdatxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommitted)
                        TxnFlag = True
                        StrChkRet = objuna.FnChkApprv(strunqid, strMnuID)
                        ' Replaces the entity-wrapped text used for validation with the plain
                        ' DataSet XML that is passed to FnUpdAstMSt and the unauthorized list.
                        strmodxml = objthedll.FnDSToXML(ds)
                        If StrChkRet(0) = "0" Then
                            ' Without approval the change is written at once, with LSTMODBY and
                            ' LSTMODDT added as columns; these must not already exist in the first
                            ' table.
                            Call FnAssignToDS(ds, "LSTMODBY", strUsrID)
                            Call FnAssignToDS(ds, "LSTMODDT", strDtTime)
                            strmodxml = objthedll.FnDSToXML(ds)
                            StrLclRet = objdal.FnUpdAstMSt(strMnuID, strunqid, strmodxml, strDtTime, strUsrID, AllowOverride, stredit, nRecs, strmode, strLang, stropbrid)
                            If StrLclRet(0) <> "-1" Then
                                StrResultStatus = "0"
                            End If
                        Else
                            ' With approval required and no pending entry yet, the record is
                            ' updated and a new unauthorized entry added. When an entry already
                            ' exists, only that entry is overwritten with strscreenxml and the
                            ' record is left as it is.
                            StrUnAuthRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                            If StrUnAuthRet(0) = "0" Then
                                StrLclRet = objdal.FnUpdAstMSt(strMnuID, strunqid, strmodxml, strDtTime, strUsrID, AllowOverride, stredit, nRecs, strmode, strLang, stropbrid)
                                If StrLclRet(0) <> "-1" Then
                                    StrResultStatus = "0"
                                End If
                                StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                If StrLclRet(0) <> "-1" Then
                                    StrResultStatus = "0"
                                End If
                            Else

                                StrLclRet = objuna.FnUpdateUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, strDtTime)
                                If StrLclRet(0) <> "-1" Then
                                    StrResultStatus = "0"
                                End If
                            End If
                        End If
                        ' P001 reports a commit, and E001 with status "0" a rollback.
                        If StrResultStatus = "-1" Then
                            objdatxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", strLang, "MSG"), "")
                        Else
                            objdatxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                            StrRet(0) = "0"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objthedll.FNReadResource("E001", strLang, "MSG"), "")
                        End If
                        StrLclRet(1) = StrErrMsg
                    ElseIf StrChkRet(0) = "-1" Then
                        StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, "LCK_tTypeEnt", "LckTypeID")
                        strerrmsg1 = objthedll.FNReadResource("V002", strLang, "MSG")
                        Dim StrMsgParamval As String
                        StrMsgParamval = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", StrMsgParamval, "")
                        ' No transaction was begun on this path, so there is nothing to roll back.
                        StrRet(0) = "1"
                    Else
                        StrErrMsg = StrChkRet(1)
                        StrLclRet(1) = StrErrMsg
                        StrRet(0) = "0"
                    End If

                ' Approval: the pending change is turned into the stored record and removed from
                ' the unauthorized list in one transaction.
                Case "A"
                    Dim dsresult1 As New DataSet
                    Dim dsresult2 As New DataSet
                    stredit = "N"
                    nRecs = 1
                    ' The transaction starts before FnApprove, so the approval, the record update
                    ' and the deletion commit or roll back together.
                    objdatxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    ' FnApprove returns "1" together with the pending record. Code "2" maps to
                    ' P014 and is committed because StrLclRet(0) is forced to "-1". Codes "3", "4"
                    ' and "5" map to P007, V040 and P008, any other to E014, and roll back.
                    StrApprvRet = objuna.FnApprove(strunqid, strMnuID, strScrMVal, stropbrid, strUsrID, strDtTime)

                    If StrApprvRet(0) = "1" Then


                        ' The approval result holds the stored screen XML in column 0, and columns
                        ' 1 onward hold extra values copied onto the approved record. Example:
                        ' columns xml, A and B give ctr 1 and 2, adding A and B as string columns
                        ' with row 0's values. A name already present in ds's first table makes
                        ' Columns.Add throw.
                        dsresult1 = objthedll.FnXMLToDS(StrApprvRet(1), "")
                        dsresult2 = objthedll.FnXMLToDS(CType(dsresult1.Tables(0).Rows(0)(0), String), "")


                        ds = dsresult2.Copy
                        For ctr = 1 To dsresult1.Tables(0).Columns.Count - 1
                            FnAssignToDS(ds, dsresult1.Tables(0).Columns(ctr).ToString, CType(dsresult1.Tables(0).Rows(0)(ctr), String))
                        Next

                        ' Sets the schema on the data layer before the update, as R also does.
                        objdal.ScrXmlSchema = _ScrXmlSchema
                        StrReturnXML = objthedll.FnDSToXML(ds)
                        ' The pending entry is deleted only after the record update succeeds; if
                        ' either step fails, the message is E014 and the transaction rolls back.
                        StrLclRet = objdal.FnUpdAstMSt(strMnuID, strunqid, StrReturnXML, strDtTime, strUsrID, AllowOverride, stredit, nRecs, strmode, strLang, stropbrid)
                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                        End If
                        If StrLclRet(0) = "-1" Then
                            StrMsgCode = "P003"
                        Else
                            StrMsgCode = "E014"
                        End If
                    Else
                        StrLclRet(0) = "0"
                        If StrApprvRet(0) = "2" Then
                            StrMsgCode = "P014"
                            StrLclRet(0) = "-1"
                        ElseIf StrApprvRet(0) = "3" Then
                            StrMsgCode = "P007"
                        ElseIf StrApprvRet(0) = "4" Then
                            StrMsgCode = "V040"
                        ElseIf StrApprvRet(0) = "5" Then
                            StrMsgCode = "P008"
                        Else
                            StrMsgCode = "E014"
                        End If
                    End If
                    If StrLclRet(0) = "-1" Then
                        objdatxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objdatxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                        StrRet(0) = "0"
                    End If
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, StrMsgCode, "PROCESS", objthedll.FNReadResource(StrMsgCode, strLang, "MSG"), "")
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)


                Case "NF"
                    ' NF stores the whole request snapshot as a new draft. StrRet takes
                    ' FnInsertDraft's result, so on failure the status is whatever that call
                    ' returned.
                    objdatxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    StrRet = objdraft.FnInsertDraft(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, strDtTime)
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strLang, "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        ' P026 reports a failed draft save, after which the transaction is rolled
                        ' back.
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P026", "validation", objthedll.FNReadResource("P026", strLang, "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    End If
                    If StrRet(0) = "-1" Then
                        objdatxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objdatxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If
                Case "GF"
                    ' ds is reset to an empty DataSet before the draft update, so the XML built in
                    ' this branch carries only entity variables and messages.
                    ds = New DataSet
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    objdatxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    ' GF overwrites the draft named by HDU_PK_ID with the current screen XML and
                    ' the display value.
                    StrRet = objdraft.FnUpdateDraft(strunqid, strPKID, strdispfld, strscreenxml, strUsrID, strDtTime)
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strLang, "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P026", "validation", objthedll.FNReadResource("P026", strLang, "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    End If
                    If StrRet(0) = "-1" Then
                        objdatxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objdatxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If


                Case "R"
                    StrActionType = "R"
                    nRecs = 0
                    objdatxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    objdal.ScrXmlSchema = _ScrXmlSchema
                    ' FnReject runs first, and the record is updated with action "R" only when it
                    ' reports "-1". Either failure ends in E001 and a rollback.
                    StrLclRet = objuna.FnReject(strunqid, strMnuID, strScrMVal, stropbrid)

                    If StrLclRet(0) = "-1" Then
                        ' The raw screen XML is passed here, unlike A, which passes the rebuilt
                        ' pending record.
                        StrLclRet = objdal.FnUpdAstMSt(strMnuID, strunqid, strscreenxml, strDtTime, strUsrID, AllowOverride, StrActionType, nRecs, strmode, strLang, stropbrid)
                    End If
                    If StrLclRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", strLang, "MSG"), "")
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objthedll.FNReadResource("E001", strLang, "MSG"), "")
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    End If
                    If StrLclRet(0) = "-1" Then
                        objdatxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                        StrLclRet(0) = "-1"
                    Else
                        objdatxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                        StrRet(0) = "0"
                    End If
            End Select
            ' For every branch that reaches this point, the response XML is rebuilt from the
            ' request DataSet dsobj with all appended messages, replacing any XML a branch stored
            ' in index 1.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)

            ' StrRet(0) is "-1" unless a branch set it: "0" after a rollback in MC, A or R, "1"
            ' for an MC validation refusal, and the draft call's own status in NF and GF.
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            ' Every branch that begins a transaction also ends it and clears TxnFlag, so it is
            ' still True here only when an exception escaped in between.
            If TxnFlag = True Then
                objdatxn.FuncRollbackTransaction(strunqid)
            End If
            objdatxn.FuncCloseConnection(strunqid)
        End Try
    End Function
    ''' <summary>
    ''' Deletes a locker type in mode "D" only. StrRet(0) is "-1" unless the delete rolls back,
    ''' when it is "0". P002, V099 or the error text from FnDelLckTyp tells what happened.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal blnAllowOverride As Boolean = False)
        Dim StrValue As String
        Try
            StrRet(0) = "-1"
            Call FnAssgnEvToStr(strXML, colnEntVar, dsobj)
            StrValue = dsobj.Tables(strTblName).Rows(0)("LckTypeID")
            objdatxn.FuncCreateConnection(strunqid, strconn)
            ' The transaction begins for every mode, but only "D" ends it; for any other mode
            ' TxnFlag stays True and the Finally block rolls it back.
            objdatxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommitted)
            TxnFlag = True
            strXML = objthedll.FnDSToXML(dsobj)
            Select Case strmode
                Case "D"
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' FnLckTypApprvChk "-1" goes straight to deletion; otherwise
                    ' FnLCKTypeEntEditChk decides. If that also refuses, V099 is appended and the
                    ' rollback follows.
                    StrLclRet(0) = objdal.FnLckTypApprvChk(strunqid, StrValue)
                    If StrLclRet(0) = "-1" Then
                        ' Pending entries for the key are removed before the record itself. If
                        ' that removal fails, the status stays other than "-1" and the transaction
                        ' rolls back with no message added.
                        StrLclRet = objuna.FnDelUnAuthRecs(strunqid, strMnuID, strScrMVal, strLang)

                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objdal.FnDelLckTyp(strunqid, StrValue, strLang, stropbrid)
                            If StrLclRet(0) = "-1" Then
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objthedll.FNReadResource("P002", strLang, "MSG"), "")
                                StrLclRet(1) = StrErrMsg
                            Else
                                ' The delete's own error text replaces StrErrMsg, and status "0"
                                ' forces the rollback.
                                StrErrMsg = StrLclRet(1)
                                StrLclRet(0) = "0"
                            End If
                        End If
                    Else
                        StrLclRet(0) = objdal.FnLCKTypeEntEditChk(strunqid, StrValue)
                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objuna.FnDelUnAuthRecs(strunqid, strMnuID, strScrMVal, strLang)

                            If StrLclRet(0) = "-1" Then
                                StrLclRet = objdal.FnDelLckTyp(strunqid, StrValue, strLang, stropbrid)
                                If StrLclRet(0) = "-1" Then
                                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objthedll.FNReadResource("P002", strLang, "MSG"), "")
                                Else
                                    StrErrMsg = StrLclRet(1)
                                    StrLclRet(0) = "0"
                                End If
                            End If
                        Else
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objthedll.FNReadResource("V099", strLang, "MSG"), "")
                        End If
                    End If
                    If StrLclRet(0) = "-1" Then
                        objdatxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objdatxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                        StrRet(0) = "0"
                    End If
            End Select

            ' The response is built from the request data with the accumulated messages.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

            StrRet(1) = StrLclRet(1)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            If TxnFlag = True Then
                objdatxn.FuncRollbackTransaction(strunqid)
            End If
            objdatxn.FuncCloseConnection(strunqid)
        End Try
    End Function
    ''' <summary>
    ''' Adds ItmName as a new string column on the first table and sets it on row 0. It has no
    ''' declared return type, so it returns Nothing. Columns.Add throws DuplicateNameException if
    ''' the column already exists, and row 0 must exist.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, _
    ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0)(ItmName) = ItmVal.ToString()
            Exit Function
        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Schema text handed to FuncGetXMLString when requests are parsed, and forwarded to objbl or
    ''' objdal before validation and updates; it must be set before the public methods are called.
    ''' </summary>
    Private _ScrXmlSchema As String
    Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property
    Private _ParentScrId As String
    Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property
    ''' <summary>
    ''' When not empty, NC and GC also register the record under this menu in the unauthorized list.
    ''' An unset value compares equal to "" in VB, so leaving it unset skips that step.
    ''' </summary>
    Private _ParentMnuId As String
    Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set
    End Property
    ''' <summary>
    ''' Stored as the parent menu's pending entry; it is read only in NC and GC when ParentMnuId is
    ''' set.
    ''' </summary>
    Private _ParentXML As String
    Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property
    ''' <summary>
    ''' Parses the request twice: once with the schema into colnEntVar and a fresh DataSet, and once
    ''' into DsFrm, whose first row holds the ev fields. It then sets every string field the
    ''' branches use. The request must contain LCK_tTypeEnt and TBLCONTROLDEF with a row each, or
    ''' the reads below throw.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            DS = New DataSet
            Dim DsFrm As New DataSet
            Call objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
            Call objxmlmsg.FuncGetXMLString(strXML, DsFrm, DS, StrErrMsg)
            strScrID = DsFrm.Tables(0).Rows(0)("evScrId")
            strUsrID = DsFrm.Tables(0).Rows(0)("evUsrId")
            ' strmode takes evOprtnTag, the value each Select Case tests.
            strmode = DsFrm.Tables(0).Rows(0)("evOprtnTag")
            strMnuID = DsFrm.Tables(0).Rows(0)("evMnuId")
            stropbrid = DsFrm.Tables(0).Rows(0)("evBrId")
            strDtTime = DsFrm.Tables(0).Rows(0)("evDateTime")
            strLang = DsFrm.Tables(0).Rows(0)("evUsrBrwLang")

            strTblName = DS.Tables(0).TableName
            ' Example: user "U1", screen "S2" and date-time "T3" give "U1S2T3"; unlike
            ' FnRtnListItem, spaces in the date-time are kept.
            strunqid = strUsrID & strScrID & strDtTime
            strconn = objconfig.GetCnStr


            ' Columns("LckTypeID") returns Nothing when the column is absent, and this line then
            ' throws NullReferenceException; otherwise it stores the name "LckTypeID".
            strKyFlds = DS.Tables(0).Columns("LckTypeID").ColumnName
            strScrMVal = DS.Tables("LCK_tTypeEnt").Rows(0)("LckTypeID")
            strdispfld = DS.Tables("LCK_tTypeEnt").Rows(0)("LckTypeID")
            ' This snapshot is taken before any branch changes the data, and it feeds M, NC, GC,
            ' MC and the unauthorized and draft stores.
            strscreenxml = objthedll.FnDSToXML(DS)
            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            Exit Function


        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Asks the sequence generator for the next value for a purpose and branch, and returns the
    ''' Value column of its first row. With no table or no row, the function falls off the end and
    ''' returns Nothing, since it has no declared type.
    ''' </summary>
    Private Function FuncGenCode(ByVal strunqid As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim dsCd As New DataSet
        Try
            dsCd = New DataSet
            dsCd = objthedll.FnXMLToDS(objSeqGen.GetNextValue(strunqid, strPurpose, strBrID), "")

            If dsCd.Tables.Count > 0 Then
                If dsCd.Tables(0).Rows.Count > 0 Then
                    Return CType(dsCd.Tables(0).Rows(0)("Value"), String)
                End If
            End If
        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Submits the current value to SetNextValue and keeps it when Changed is "0", else returns the
    ''' generator's Value. Example: "X" with Changed "0" returns "X"; with Changed "1" and Value "Y"
    ''' it returns "Y". The result must hold a row, or the read throws.
    ''' </summary>
    Private Function FuncGenCodeChk(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim dsResult As New DataSet
            Dim dsCd As New DataSet
            dsCd = objthedll.FnXMLToDS(objSeqGen.SetNextValue(strUniqueID, strCurVal, strPurpose, " ", strBrID), "")

            Dim str As String
            If dsCd.Tables(0).Rows(0)("Changed") <> "0" Then
                str = CType(dsCd.Tables(0).Rows(0)("Value"), String)
            Else
                str = strCurVal
            End If
            Return str
        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Builds a blank screen: parses the request into a DataSet named DETAIL and stamps the user's
    ''' evBrId into LCK_tTypeEnt.BrID and TBLCONTROL.OprBrID. It uses its own result array, leaves
    ''' StrRet untouched and opens no connection.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, ByVal blnAllowOverride As Boolean) As String()
        Try
            Dim dsinit As New DataSet
            Dim StrRetInit(2) As String
            dsinit.DataSetName = "DETAIL"
            Call objxmlmsg.FuncGetXMLString(strxml, colnEntVar, dsinit, StrErrMsg, _ScrXmlSchema)
            dsinit.Tables("LCK_tTypeEnt").Rows(0)("BrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            dsinit.Tables("TBLCONTROL").Rows(0)("OprBrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            StrRetInit(0) = "-1"
            StrRetInit(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsinit, StrErrMsg)
            Return StrRetInit
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns list items as XML for a purpose. The unique id joins evScrId, evMnuId and evDateTime
    ''' in that order, with the spaces removed from the date-time; "A", "B" and "1 2" give "AB12".
    ''' colPkVal and colScrVal go in empty.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Dim colPkVal As New Collection
        Dim colScrVal As New Collection
        Try

            ds = New DataSet
            Call objxmlmsg.FuncGetXMLString(strxml, colnEntVar, ds, StrErrMsg, "")
            strUsrID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evScrId")
            strScrID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strDtTime = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strDtTime = Replace(strDtTime, " ", "")
            strunqid = strUsrID & strScrID & strDtTime
            ds = objWELNONO.FnRtnListItem(strunqid, strPurpose, colPkVal, colScrVal)
            Return (objthedll.FnDSToXML(ds))
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Responds to SecAmtChk: "Y" sets evTASKNAME to TSK_ENB, and any other value sets TSK_DSB and
    ''' zeroes SecPercentLBound and SecPercentUBound. It works on the ds field without opening a
    ''' connection and always returns "-1".
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal blnAllowOverride As Boolean = False)
        Try
            Call objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            If ds.Tables(0).Rows(0)("SecAmtChk") = "Y" Then
                objWELNONOGEN.FnChngEntColValues(colnEntVar, "evTASKNAME", "TSK_ENB")
            Else
                objWELNONOGEN.FnChngEntColValues(colnEntVar, "evTASKNAME", "TSK_DSB")
                ds.Tables(0).Rows(0)("SecPercentLBound") = 0
                ds.Tables(0).Rows(0)("SecPercentUBound") = 0
            End If
            StrRet(0) = "-1"
            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            Return StrRet
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Caption text from which FnReadCaption takes the LckTypeID label for the V002 and P010
    ''' messages; it is forwarded to objbl in NC, GC, MC and D.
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
End Class
