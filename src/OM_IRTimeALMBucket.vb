' Handles one screen's records, each keyed by five values (category purpose, category id, branch,
' product and as-on date), and exchanges the screen's state as XML messages. Each public method
' parses the incoming message into the shared dataset ds and the entity collection colnEntVar,
' then rebuilds the per-call key struniqueid from the message. That key names the connection and
' transaction that objtxn opens, commits, rolls back and closes. FnSetToDB writes according to the
' evOprtnTag mode: live data through objdal, pending-approval records through objuna and drafts
' through objdraft. FnFetchFrmDB reads those same three stores back. Both return a string array in
' which element 0 equal to "-1" counts as success and element 1 carries the reply XML.
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.DAL_WELNONO
Imports System.Data
Imports System.Data.SqlClient
Imports TTDataAccess.FRW.TTDataAccess
Imports TTDataAccess.FRW.TTDataAccess.DAComCon
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTFileServer
Imports WELNONOFRW.FRW.TTUnAuthorized
''' <summary>
''' Per-call values live in class-level fields, not in locals, and each public method reassigns them
''' from its own message. Calls on one instance must therefore not overlap, or one call's key, mode
''' and datasets would overwrite another's.
''' </summary>
Public Class OM_IRTimeALMBucket

    ''' <summary>
    ''' objxml converts between a message string and colnEntVar plus a dataset, and also appends
    ''' coded messages to strerrmsg.
    ''' </summary>
    Dim objxml As New clsXMLMessage
    Dim objsys As New clsWELNONO
    Dim objWELNONOGEN As New clsWELNONOGEN
    Dim objdraft As New DAL_Draft
    Dim objuna As New TTUnAuthorized
    ''' <summary>
    ''' objbl is asked for record validation (FnRecordValidation) before any save, and for key
    ''' validation (FnKeyvaldtn) before a modify, view or verify read.
    ''' </summary>
    Dim objbl As New BL_IRTimeALMBucket
    Dim objdal As New DAL_IRTimeALMBucket
    ''' <summary>
    ''' objtxn holds connections and transactions by the string key struniqueid, so every open,
    ''' begin, commit, rollback and close must be passed the same key.
    ''' </summary>
    Dim objtxn As New DAComCon
    ''' <summary>
    ''' objtll does all XML-to-DataSet and DataSet-to-XML conversions, and it also reads message
    ''' text by code and language.
    ''' </summary>
    Dim objtll As New StrManip
    Dim objconfig As New CBS_Config
    Dim objadd As New DAL_Address
    Dim strprdid, strerrmsg As String
    ''' <summary>
    ''' Both values are supplied by the ScrXmlSchema and ScrXmlCaption properties. The schema is
    ''' passed into every FuncGetXMLString parse, and both are copied onto objbl before validation.
    ''' </summary>
    Dim _ScrXmlSchema, _ScrXmlCaption As String
    Dim HDNAdds As String
    Dim strscreenxml As String
    Dim strconn As String
    Dim strunqid As String
    Dim StrRet(2), strdraft, strstatus As String
    Dim StrLclRet(2) As String
    Dim strchanges As String
    Dim strCataID As String
    ''' <summary>
    ''' Built as user id + menu id + message datetime. For example, "U7", "M12" and "T1" give
    ''' "U7M12T1". Two messages with the same three values would therefore share one connection key.
    ''' </summary>
    Dim struniqueid As String
    Dim strmode As String
    Dim strCrtdBy As String
    Dim strCrtdDt As String
    Dim strScrChangXML As String
    ''' <summary>
    ''' Pipe-joined record key CatgPurpId|CataID|BrId|PrdId|AsOnDate. For example, the values C, K,
    ''' B, P and D give "C|K|B|P|D". It identifies the record in every pending-approval and draft
    ''' call.
    ''' </summary>
    Dim strScrMnVal As String
    Dim strLang As String
    Dim strscreen As String
    Dim strKeyFld As String
    Dim strPKID As String
    Dim strTblName As String
    Dim strid As String
    Dim strMsgID As String
    Dim strlinkid As String
    Dim strprid As String
    Dim strproductid As String
    ''' <summary>
    ''' Set to "Y" only once a transaction has begun, so that the Catch block knows a rollback is
    ''' needed.
    ''' </summary>
    Dim strtxnflag As String
    Dim straddxml As String
    Dim stradd As String
    Dim colnEntVar() As Collection
    Dim colparam As Collection
    Dim colmaster As Collection
    Dim colln As Collection
    Dim Strgrid As String
    Dim straddr As String
    Dim straddress As String
    Dim strXmladd As String
    Dim straccid, strsubid, strbrid As String
    Dim intj As Integer
    Dim strGrdDtls As String
    Dim StrMsgParam As String
    Dim strMenuID As String
    Dim strcatg As String
    Dim stroprbrid As String
    Dim Ret(2) As String
    Dim dsdesc As New DataSet
    Dim objAddrDCol As System.Data.DataColumn
    Dim dss As DataSet
    Dim DsMst, objds, dsnew As New DataSet
    Dim dsobj As DataSet
    Dim objds1, dsapp, dsby, dsdraft, ds, dscashname, dsHis, dssel, ds1 As New DataSet
    Dim dssupd As DataSet
    Dim dsgur, dsadd As New DataSet
    Dim drflds As System.Data.DataRow
    Dim dsgrid, dsAuth, dsom, dsGrdDtls, dsGrdTp, dstmp As New DataSet
    Dim dsAddrs As DataSet
    Dim dsaddss As New DataSet
    Dim inti, i As Integer
    Dim strAsondt As String
    Dim intAuthper As Integer
    Dim strDatetime As String
    Dim strchkapp(2) As String
    ''' <summary>
    ''' When _ParentMnuId is non-blank, a new pending-approval record is first filed under that
    ''' parent menu with _ParentXML as its screen.
    ''' </summary>
    Private _ParentMnuId, _ParentXML As String
    Dim tranmode1, tranmode2 As Boolean
    Dim strActionTag As String
    ''' <summary>
    ''' Saves the screen according to evOprtnTag. NC, GC and MC validate the record and then write
    ''' it, either approved at once or held for authorization. NF and GF store it as a draft, R
    ''' rejects the pending record and A approves it. Each write runs inside one ReadCommitted
    ''' transaction that is committed only when element 0 ends as "-1".
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, Optional ByVal blnAllowOverride As String = "false") As String()
        Try
            colparam = New Collection
            strtxnflag = ""
            dsby = New DataSet
            Dim dsDelRows As New DataSet
            Dim strDelrow As String
            ' Fills colnEntVar and ds from the message. Every later read of ds assumes that the
            ' tables TBLCONTROL, TBLCONTROLDEF, FAS_tGLCatgMst and ALM_tTimeBktData each have a
            ' row 0.
            objxml.FuncGetXMLString(strXml, colnEntVar, ds, strerrmsg, _ScrXmlSchema)
            'retrieve entity values from xml message
            strMenuID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
            strDatetime = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strLang = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            ' The key must be built before FuncCreateConnection, because every later objtxn call
            ' finds this connection by it.
            struniqueid = strCrtdBy + strMenuID + strDatetime

            strmode = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")
            strconn = objconfig.GetCnStr 'connection string
            'open connection
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)

            ' HDU_PK_ID identifies a draft. GC deletes the draft by this id after a successful
            ' save, while NF and GF use it to choose between inserting and updating a draft.
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

            stroprbrid = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            ' The operating branch is written into ds before anything is serialized, so every
            ' reply carries the user's branch.
            ds.Tables("TBLCONTROL").Rows(0)("oprtnBranch") = stroprbrid
            strScrMnVal = ds.Tables("FAS_tGLCatgMst").Rows(0)("CatgPurpId") + "|" + ds.Tables("ALM_tTimeBktData").Rows(0)("CataID") + "|" + ds.Tables("ALM_tTimeBktData").Rows(0)("BrId") + "|" + ds.Tables("ALM_tTimeBktData").Rows(0)("PrdId") + "|" + ds.Tables("ALM_tTimeBktData").Rows(0)("AsOnDate")
            strXml = objtll.FnDSToXML(ds)
            ' dsom is a separate copy that receives audit columns, approval flags and reformatted
            ' grids for the database. ds stays close to what the client sent and is used to build
            ' the reply.
            dsom = ds.Copy
            If strmode = "NC" Or strmode = "GC" Or strmode = "MC" Then 'Save and authorize
                objbl.ScrXmlSchema = _ScrXmlSchema
                objbl.ScrXmlCaption = _ScrXmlCaption
                ' The validator gets the screen rebuilt as a message. A "0" result returns at once
                ' with the validator's text as the message, before any transaction is begun.
                StrLclRet = objbl.FnRecordValidation(struniqueid, objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg))
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrLclRet
                ElseIf StrLclRet(0) = "1" Or StrLclRet(0) = "-1" Then
                    ' A first element of "0" sends the record straight to approval with Authreqd
                    ' "N" and Approve "Y". Any other value sends it down the authorization path
                    ' with Authreqd "Y" and Approve "N".
                    strchkapp = objuna.FnChkApprv(struniqueid, strMenuID) 'Check Newly added or modified.
                    ' The grid rows travel as XML inside one TBLCONTROL column. They are parsed
                    ' here so that per-row columns can be added.
                    strGrdDtls = dsom.Tables("TBLCONTROL").Rows(0)("GrdTimeBkt_GrdXml")
                    dsGrdDtls = objtll.FnXMLToDS(strGrdDtls, "")

                    ' dsGrdTp is taken before the audit columns are added, so the grid placed in
                    ' the reply or in the stored screen does not carry LSTMODDT or LSTMODBY.
                    dsGrdTp = dsGrdDtls.Copy
                    strDelrow = dsom.Tables("TBLCONTROL").Rows(0)("GrdTimeBkt_DelRows")
                    dsDelRows = objtll.FnXMLToDS(strDelrow, "")

                    ' FnAssignToDS only touches Tables(0). These calls therefore stamp the first
                    ' table of dsom and every grid row with the modification time and user.
                    FnAssignToDS(dsom, "LSTMODDT", strDatetime)
                    FnAssignToDS(dsom, "LSTMODBY", strCrtdBy)

                    FnAssignToDS(dsGrdDtls, "LSTMODDT", strDatetime)
                    FnAssignToDS(dsGrdDtls, "LSTMODBY", strCrtdBy)

                    ' The transaction begins only after validation and the approval check, so an
                    ' early validation return has nothing to roll back.
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommitted)
                    strtxnflag = "Y"

                    Dim strAuthreqd, strApprove As String
                    If strchkapp(0) = "0" Then
                        strAuthreqd = "N"
                        strApprove = "Y"
                        FnAssignToDS(dsom, "Approve", "Y")
                        FnAssignToDS(dsom, "SendToEdit", "N")
                        FnAssignToDS(dsGrdDtls, "Approve", "Y")
                        FnAssignToDS(dsGrdDtls, "SendToEdit", "N")
                        ' The deleted-row XML is rewritten into attribute format only when some
                        ' rows were deleted. A blank DelRows value is left as it came.
                        If strDelrow <> "" Then dsom.Tables("TBLCONTROL").Rows(0)("GrdTimeBkt_DelRows") = objtll.FnXMLInAttrFrmt(dsDelRows)
                        ds.Tables("TBLCONTROL").Rows(0)("GrdTimeBkt_GrdXml") = objtll.FnXMLInAttrFrmt(dsGrdTp)
                        dsom.Tables("TBLCONTROL").Rows(0)("GrdTimeBkt_GrdXml") = objtll.FnXMLInAttrFrmt(dsGrdDtls)

                        StrLclRet = objdal.FuncUpdCataData(struniqueid, objxml.FuncSetXMLString(colnEntVar, dsom, strerrmsg), blnAllowOverride, strAuthreqd, strApprove)
                    Else
                        ' Every row of the grid copy that goes into the stored screen is marked
                        ' "U" in GrdRecStatus.
                        For inti = 0 To dsGrdTp.Tables(0).Rows.Count - 1
                            dsGrdTp.Tables(0).Rows(inti)("GrdRecStatus") = "U"
                        Next

                        FnAssignToDS(dsom, "Approve", "N")
                        FnAssignToDS(dsom, "SendToEdit", "Y")
                        FnAssignToDS(dsGrdDtls, "Approve", "N")
                        FnAssignToDS(dsGrdDtls, "SendToEdit", "Y")

                        ' This grid is stored through FnDSToXML, whereas the persisted copy in
                        ' dsom uses FnXMLInAttrFrmt.
                        ds.Tables("TBLCONTROL").Rows(0)("GrdTimeBkt_GrdXml") = objtll.FnDSToXML(dsGrdTp)
                        If strDelrow <> "" Then dsom.Tables("TBLCONTROL").Rows(0)("GrdTimeBkt_DelRows") = objtll.FnXMLInAttrFrmt(dsDelRows)

                        dstmp = dsGrdDtls.Copy
                        dsom.Tables("TBLCONTROL").Rows(0)("GrdTimeBkt_GrdXml") = objtll.FnXMLInAttrFrmt(dstmp)
                        ' This snapshot of ds becomes the screen stored with the pending-approval
                        ' record. Mode A later reloads it as the record to approve.
                        strscreenxml = objtll.FnDSToXML(ds)

                        ' Checks whether a pending-approval record already exists for this menu,
                        ' key and branch. The result decides between inserting a new pending
                        ' record and updating the existing one.
                        StrRet = objuna.FnFetchFrmUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid)
                        If StrRet(0) = "0" Then 'zero record in unathorized table
                            strAuthreqd = "Y"
                            strApprove = "N"
                            ' With no pending record, the data is written first. A pending record
                            ' is filed only if that write returned "-1".
                            StrLclRet = objdal.FuncUpdCataData(struniqueid, objxml.FuncSetXMLString(colnEntVar, dsom, strerrmsg), blnAllowOverride, strAuthreqd, strApprove)
                            If StrLclRet(0) = "-1" Then
                                If _ParentMnuId <> "" Then
                                    ' A pending record is filed under the parent menu only when
                                    ' none exists there yet. The screen's own record is then
                                    ' inserted only if that parent insert returned "-1".
                                    StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, _ParentMnuId, strScrMnVal, stroprbrid)
                                    If StrLclRet(0) = "0" Then 'zero record in unathorized table
                                        StrLclRet = objuna.FnInsertUnAuth(struniqueid, _ParentMnuId, strScrMnVal, stroprbrid, "", strCrtdBy, strDatetime, _ParentXML)
                                        If StrLclRet(0) = "-1" Then
                                            StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid, "", strCrtdBy, strDatetime, strscreenxml)
                                            If StrLclRet(0) <> "-1" Then
                                            End If
                                        Else
                                        End If
                                    Else
                                        StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid, "", strCrtdBy, strDatetime, strscreenxml)
                                        If StrLclRet(0) <> "-1" Then
                                        End If
                                    End If

                                Else
                                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid, "", strCrtdBy, strDatetime, strscreenxml)
                                    If StrLclRet(0) <> "-1" Then
                                    End If
                                End If
                            End If
                        Else
                            strAuthreqd = "Y"
                            strApprove = "N"
                            ' With a pending record already present, the data is rewritten and the
                            ' stored screen is replaced by the new snapshot, so only the latest
                            ' edit waits for approval.
                            StrLclRet = objdal.FuncUpdCataData(struniqueid, objxml.FuncSetXMLString(colnEntVar, dsom, strerrmsg), blnAllowOverride, strAuthreqd, strApprove)
                            If StrLclRet(0) = "-1" Then
                                StrLclRet = objuna.FnUpdateUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid, "", strscreenxml, strCrtdBy, strDatetime)
                            End If
                        End If
                    End If

                    ' Only MC and NC get a success or failure message here. GC's message is
                    ' decided by the draft deletion below.
                    If strmode = "MC" Or strmode = "NC" Then
                        If StrLclRet(0) = "-1" Then
                            strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P001", "Process", objtll.FNReadResource("P001", "en-US", "MSG"), "")
                            StrLclRet(1) = strerrmsg
                            StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                            StrLclRet(0) = "-1"
                        Else
                            strerrmsg = objxml.FuncAppendMessage(strerrmsg, "E001", "ERROR", objtll.FNReadResource("E001", strLang, "MSG"), "")
                            StrLclRet(1) = strerrmsg
                            StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                        End If
                    End If
                End If

                If strmode = "GC" And StrLclRet(0) = "-1" Then
                    ' A successful GC save also removes the draft it came from. If the deletion
                    ' reports 0, the outcome becomes "0" with message P027, so the save is rolled
                    ' back as well.
                    StrRet = objdraft.FnDeleteDraft(struniqueid, strPKID)
                    If StrRet(0) = 0 Then
                        strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P027", "PROCESS", objtll.FNReadResource("P027", strLang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(0) = "0"
                    End If
                End If

                ' This single decision covers the data write, the pending-record write and the
                ' draft deletion together, so either all of them persist or none do.
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If
                ' The reply is built from ds, not dsom, so the client never receives the audit and
                ' approval columns.
                StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                Return StrLclRet

            ElseIf strmode = "NF" Or strmode = "GF" Then

                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommitted)
                strtxnflag = "Y"
                ' The whole screen, including its grid XML, is serialized as the draft body, so
                ' mode G in FnFetchFrmDB can restore it without any further lookups.
                strscreenxml = objtll.FnDSToXML(ds)
                strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                ' A blank HDU_PK_ID inserts a new draft under the menu, key and branch. Any other
                ' value updates the draft with that id.
                If strPKID = "" Then
                    StrLclRet = objdraft.FnInsertDraft(struniqueid, strMenuID, strScrMnVal, stroprbrid, "", strscreenxml, strCrtdBy, strDatetime)
                Else
                    StrLclRet = objdraft.FnUpdateDraft(struniqueid, strPKID, "", strscreenxml, strCrtdBy, strDatetime)
                End If
                If StrLclRet(0) = "-1" Then
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objtll.FNReadResource("P005", strLang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                Else
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P026", "PROCESS", objtll.FNReadResource("P026", strLang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                End If
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If

                'Reject
            ElseIf strmode = "R" Then
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommitted)
                strtxnflag = "Y"
                ' The first element of the FnReject result decides whether the data is rewritten.
                ' On "0" nothing more is written, and the outcome stays "0", which leads to
                ' rollback.
                StrLclRet = objuna.FnReject(struniqueid, strMenuID, strScrMnVal, stroprbrid)

                Dim strAuthreqd, strApprove As String
                ' Authreqd "R" is the flag passed to FuncUpdCataData for a rejection, whereas
                ' saves pass "N" or "Y".
                strAuthreqd = "R"
                strApprove = "N"
                If StrLclRet(0) <> "0" Then
                    Dim dsgriddet1 As New DataSet
                    Dim dsgriddet As New DataSet
                    ' A local copy is used here, so dsom itself is not changed by the reject path.
                    ' The grid is reparsed and rewritten in attribute format before being
                    ' persisted.
                    dsgriddet1 = dsom.Copy
                    strGrdDtls = dsgriddet1.Tables("TBLCONTROL").Rows(0)("GrdTimeBkt_GrdXml")
                    dsGrdDtls = objtll.FnXMLToDS(strGrdDtls, "")
                    dsgriddet = dsGrdDtls.Copy
                    dsgriddet1.Tables("TBLCONTROL").Rows(0)("GrdTimeBkt_GrdXml") = objtll.FnXMLInAttrFrmt(dsgriddet)

                    StrLclRet = objdal.FuncUpdCataData(struniqueid, objxml.FuncSetXMLString(colnEntVar, dsgriddet1, strerrmsg), blnAllowOverride, strAuthreqd, strApprove)
                End If
                If StrLclRet(0) = "-1" Then
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P004", "Process", objtll.FNReadResource("P004", strLang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                Else
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "E001", "ERROR", objtll.FNReadResource("E001", strLang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                End If
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If
                'authorize
            ElseIf strmode = "A" Then
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommitted)
                strtxnflag = "Y"
                ' FnApprove reports status codes. Only "1" returns the stored pending record,
                ' which is then written as approved data.
                StrLclRet = objuna.FnApprove(struniqueid, strMenuID, strScrMnVal, stroprbrid, strCrtdBy, strDatetime)
                If StrLclRet(0) = "1" Then
                    Dim dsapproval As New DataSet
                    Dim dstmpScreen As New DataSet
                    ' Row 0 of the approval result holds the stored screen XML in column 0. That
                    ' screen replaces ds and dsom, so both the write and the reply use the pending
                    ' data rather than the data the client sent.
                    dsapproval = objtll.FnXMLToDS(StrLclRet(1), "")
                    dstmpScreen = objtll.FnXMLToDS(dsapproval.Tables(0).Rows(0)(0), "")
                    ds = dstmpScreen.Copy
                    dsom = dstmpScreen.Copy
                    dsadd = objtll.FnXMLToDS(dsom.Tables("TBLCONTROL").Rows(0)("GrdTimeBkt_GrdXml"), "")
                    Dim intcnt As Integer
                    ' Starting at index 1 skips the stored-screen column. For example, an approval
                    ' table with columns 0, 1 and 2 adds columns 1 and 2, with row 0's values, to
                    ' dsom's first table and later to every grid row.
                    For intcnt = 1 To dsapproval.Tables(0).Columns.Count - 1
                        FnAssignToDS(dsom, dsapproval.Tables(0).Columns(intcnt).ToString, dsapproval.Tables(0).Rows(0)(intcnt))
                    Next
                    FnAssignToDS(dsom, "Approve", "Y")
                    FnAssignToDS(dsom, "Reject", "N")
                    FnAssignToDS(dsom, "SendToEdit", "N")
                    strDelrow = dsom.Tables("TBLCONTROL").Rows(0)("GrdTimeBkt_DelRows")
                    dsDelRows = objtll.FnXMLToDS(strDelrow, "")

                    strGrdDtls = dsom.Tables("TBLCONTROL").Rows(0)("GrdTimeBkt_GrdXml")
                    dsGrdDtls = objtll.FnXMLToDS(strGrdDtls, "")
                    FnAssignToDS(dsGrdDtls, "Approve", "Y")
                    FnAssignToDS(dsGrdDtls, "Reject", "N")
                    FnAssignToDS(dsGrdDtls, "SendToEdit", "N")
                    For intcnt = 1 To dsapproval.Tables(0).Columns.Count - 1
                        FnAssignToDS(dsGrdDtls, dsapproval.Tables(0).Columns(intcnt).ToString, dsapproval.Tables(0).Rows(0)(intcnt))
                    Next
                    If strDelrow <> "" Then dsom.Tables("TBLCONTROL").Rows(0)("GrdTimeBkt_DelRows") = objtll.FnXMLInAttrFrmt(dsDelRows)
                    dsom.Tables("TBLCONTROL").Rows(0)("GrdTimeBkt_GrdXml") = objtll.FnXMLInAttrFrmt(dsGrdDtls)

                    ' Only this path hands the schema to objdal before FuncUpdCataData.
                    objdal.ScrXmlSchema = _ScrXmlSchema
                    Dim strAuthreqd, strApprove As String
                    strAuthreqd = "N"
                    strApprove = "Y"
                    StrLclRet = objdal.FuncUpdCataData(struniqueid, objxml.FuncSetXMLString(colnEntVar, dsom, strerrmsg), blnAllowOverride, strAuthreqd, strApprove)

                    If StrLclRet(0) = "-1" Then
                        ' The pending record is deleted only after the approved data has been
                        ' written successfully, and both steps share one commit.
                        StrLclRet = objuna.FnDeleteUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid)
                    End If
                    If StrLclRet(0) = "-1" Then
                        strMsgID = "P003"
                    Else
                        strMsgID = "E001"
                    End If
                Else
                    ' Code "2" is turned into success, so the transaction commits with message
                    ' P003. Codes 3, 4 and 5 keep a non "-1" first element, so they roll back with
                    ' their own messages.
                    If StrLclRet(0) = "2" Then
                        strMsgID = "P003"
                        StrLclRet(0) = "-1"
                    ElseIf StrLclRet(0) = "3" Then
                        strMsgID = "P007"
                    ElseIf StrLclRet(0) = "4" Then
                        strMsgID = "V040"
                    ElseIf StrLclRet(0) = "5" Then
                        strMsgID = "P008"
                    End If
                End If
                strerrmsg = objxml.FuncAppendMessage(strerrmsg, strMsgID, "Process", objtll.FNReadResource(strMsgID, "en-US", "MSG"), "")
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If

                StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)

            End If
            Return StrLclRet
        Catch ex As Exception
            ' Only a begun transaction is rolled back. The exception is then rethrown to the
            ' caller unchanged.
            If strtxnflag = "Y" Then
                objtxn.FuncRollbackTransaction(struniqueid)
                objtxn.FuncCloseConnection(struniqueid)
            End If
            Throw
        Finally
            ' Runs on every exit, including the early Returns, so the connection opened by
            ' FuncCreateConnection is always released.
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function
    ''' <summary>
    ''' Loads the screen according to evOprtnTag. M and N return live data or, if one exists, the
    ''' pending record. G returns a saved draft, U returns a pending record by id, V returns live
    ''' data after key validation, and H returns live data with addresses. No transaction is used.
    ''' When no branch returns, the function ends without setting a result.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strxml As String, Optional ByVal blnAllowOverride As String = "false") As String()
        Try
            colparam = New Collection
            colmaster = New Collection

            objxml.FuncGetXMLString(strxml, colnEntVar, ds, strerrmsg, _ScrXmlSchema)

            strconn = objconfig.GetCnStr
            'retrieve entity values from xml message
            strMenuID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
            strDatetime = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strLang = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            stroprbrid = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            struniqueid = strCrtdBy + strMenuID + strDatetime
            ' The branch is written before the fields are read, so every reply built from ds
            ' reports the user's operating branch.
            ds.Tables("TBLCONTROL").Rows(0)("oprtnBranch") = stroprbrid

            'Open connection
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            ' Built the same way as in FnSetToDB, so that reads find the pending records filed by
            ' saves.
            strScrMnVal = ds.Tables("FAS_tGLCatgMst").Rows(0)("CatgPurpId") + "|" + ds.Tables("ALM_tTimeBktData").Rows(0)("CataID") + "|" + ds.Tables("ALM_tTimeBktData").Rows(0)("BrId") + "|" + ds.Tables("ALM_tTimeBktData").Rows(0)("PrdId") + "|" + ds.Tables("ALM_tTimeBktData").Rows(0)("AsOnDate")
            strmode = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")
            strTblName = ds.Tables(0).TableName
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strbrid = ds.Tables("ALM_tTimeBktData").Rows(0)("BrID")
            strcatg = ds.Tables("FAS_tGLCatgMst").Rows(0)("CatgPurpId")
            strprid = ds.Tables("ALM_tTimeBktData").Rows(0)("PrdID")
            strCataID = ds.Tables("ALM_tTimeBktData").Rows(0)("CataID")
            strAsondt = ds.Tables("ALM_tTimeBktData").Rows(0)("AsOnDate")
            dss = New DataSet
            Dim dstmpScreen As New DataSet

            If strmode = "M" Or strmode = "N" Then  'modify and view
                objbl.ScrXmlSchema = _ScrXmlSchema
                objbl.ScrXmlCaption = _ScrXmlCaption
                StrLclRet = objbl.FnKeyvaldtn(struniqueid, objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg))

                ' "0" means key validation failed, and the validator's text is returned as the
                ' message. "-1" returns the client's own screen with descriptions filled in. "1"
                ' goes on to look for stored data.
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrLclRet

                ElseIf StrLclRet(0) = "-1" Then
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    ' Description tables come back in the order product (table 0), branch (table
                    ' 1) and category (table 2). They are copied into the D-prefixed display
                    ' fields only when the lookup succeeded.
                    Ret = objdal.FnGetDescFld(struniqueid, strbrid, strprid, strCataID)
                    If Ret(0) = "-1" Then
                        dsdesc = objtll.FnXMLToDS(Ret(1), "")
                        ds.Tables("ALM_tTimeBktData").Rows(0)("DBrID") = dsdesc.Tables(1).Rows(0)("BrName")
                        ds.Tables("ALM_tTimeBktData").Rows(0)("DPrdID") = dsdesc.Tables(0).Rows(0)("PrdDesc")
                        ds.Tables("ALM_tTimeBktData").Rows(0)("DCataID") = dsdesc.Tables(2).Rows(0)("CatgName")
                    End If
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    ds.Tables("TBLCONTROL").Rows(0)("oprtnBranch") = stroprbrid
                    StrLclRet(0) = "-1"
                    Return StrLclRet

                ElseIf StrLclRet(0) = "1" Then
                    StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid)
                    ' "0" means no pending record, so the live data is read. Any other code except
                    ' "6" means a pending record exists, and its stored screen is returned in
                    ' place of ds.
                    If StrLclRet(0) = "0" Then
                        Dim strapp As String
                        strapp = "N"
                        StrLclRet = objdal.FuncSelCataData(struniqueid, strcatg, strbrid, strprid, strCataID, strAsondt)
                        If StrLclRet(0) = "-1" Then
                            dssel = objtll.FnXMLToDS(StrLclRet(1), "")
                            dssel.DataSetName = "Newdataset"
                            dssel.Tables(0).TableName = "ITEMDET"
                            ds.Tables("TBLCONTROL").Rows(0)("GrdTimeBkt_GrdXml") = objtll.FnXMLInAttrFrmt(dssel)
                            Strgrid = ds.Tables("TBLCONTROL").Rows(0)("GrdTimeBkt_GrdXml")
                            Dim dsgrddet As New DataSet
                            dsgrddet = objtll.FnXMLToDS(Strgrid, "")
                            ds.Tables("TBLCONTROL").Rows(0)("GrdTimeBkt_GrdXml") = objtll.FnXMLInAttrFrmt(dsgrddet)
                            ds.Tables("TBLCONTROL").Rows(0)("oprtnBranch") = stroprbrid
                        Else
                            StrLclRet(0) = "-1"
                            StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                            Return StrLclRet
                        End If
                        If StrLclRet(0) = "-1" Then
                            ds.DataSetName = "DETAIL"
                            StrLclRet(0) = "-1"
                            ' The trailing flags are "Y","N" when live data is returned and
                            ' "N","N" when a stored screen is returned.
                            objsys.FnReturnRecStatusEnt(struniqueid, strLang, strMenuID, strScrMnVal, colnEntVar, strmode, stroprbrid, "Y", "N")
                            Ret = objdal.FnGetDescFld(struniqueid, strbrid, strprid, strCataID)
                            If Ret(0) = "-1" Then
                                dsdesc = objtll.FnXMLToDS(Ret(1), "")
                                ds.Tables("ALM_tTimeBktData").Rows(0)("DBrID") = dsdesc.Tables(1).Rows(0)("BrName")
                                ds.Tables("ALM_tTimeBktData").Rows(0)("DPrdID") = dsdesc.Tables(0).Rows(0)("PrdDesc")
                                ds.Tables("ALM_tTimeBktData").Rows(0)("DCataID") = dsdesc.Tables(2).Rows(0)("CatgName")
                            End If
                            StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                            Return StrLclRet
                        End If
                    ElseIf StrLclRet(0) = "6" Then
                        strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P009", "Process", objtll.FNReadResource("P009", strLang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    ElseIf StrLclRet(0) <> "0" Then
                        ' The stored screen is returned only when its first table has rows. An
                        ' empty stored screen falls out of this branch with no reply built.
                        dss = objtll.FnXMLToDS(StrLclRet(1), "")
                        dstmpScreen = objtll.FnXMLToDS(dss.Tables(0).Rows(0)(0), "")
                        If dstmpScreen.Tables(0).Rows.Count > 0 Then
                            objsys.FnReturnRecStatusEnt(struniqueid, strLang, strMenuID, strScrMnVal, colnEntVar, strmode, stroprbrid, "N", "N")
                            Ret = objdal.FnGetDescFld(struniqueid, strbrid, strprid, strCataID)
                            If Ret(0) = "-1" Then
                                dsdesc = objtll.FnXMLToDS(Ret(1), "")
                                ds.Tables("ALM_tTimeBktData").Rows(0)("DBrID") = dsdesc.Tables(1).Rows(0)("BrName")
                                ds.Tables("ALM_tTimeBktData").Rows(0)("DPrdID") = dsdesc.Tables(0).Rows(0)("PrdDesc")
                                ds.Tables("ALM_tTimeBktData").Rows(0)("DCataID") = dsdesc.Tables(2).Rows(0)("CatgName")
                            End If
                            ' The stored screen keeps its saved values, but the branch is
                            ' refreshed to the current user's.
                            dstmpScreen.Tables("TBLCONTROL").Rows(0)("oprtnBranch") = stroprbrid
                            StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, dstmpScreen, strerrmsg)

                            Return StrLclRet
                        End If
                    End If
                End If

            ElseIf strmode = "G" Then 'get from the draft table 
                ' Row 0, column 0 of the draft result holds the screen XML saved by NF or GF. The
                ' id and branch are overwritten so that a later save updates this same draft.
                StrLclRet = objdraft.FnGetDraft(struniqueid, strPKID)
                dsdraft = objtll.FnXMLToDS(StrLclRet(1), "")
                If dsdraft.Tables(0).Rows.Count > 0 Then
                    dsdraft = objtll.FnXMLToDS(dsdraft.Tables(0).Rows(0)(0), "")
                    ds = dsdraft.Copy
                    ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                    ds.Tables("TBLCONTROL").Rows(0)("oprtnBranch") = stroprbrid
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If
            ElseIf strmode = "U" Then
                ' An id of "-1" is refused with message V017 before any lookup.
                If strPKID = "-1" Then
                    StrLclRet(0) = "0"
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "V017", "PROCESS", objtll.FNReadResource("V017", strLang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If
                ' Reads the pending record by id. Its stored screen, not the client's ds, becomes
                ' the reply.
                StrLclRet = objuna.FnGETUnAuth(struniqueid, strPKID)
                dss = objtll.FnXMLToDS(StrLclRet(1), "")
                dsnew = objtll.FnXMLToDS(dss.Tables(0).Rows(0)(0), "")
                objsys.FnReturnRecStatusEnt(struniqueid, strLang, strMenuID, strScrMnVal, colnEntVar, strmode, stroprbrid, "N", "N")
                dsnew.Tables("TBLCONTROL").Rows(0)("oprtnBranch") = stroprbrid
                StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, dsnew, strerrmsg)
                Return StrLclRet
                'verify
            ElseIf strmode = "V" Then
                objbl.ScrXmlSchema = _ScrXmlSchema
                objbl.ScrXmlCaption = _ScrXmlCaption

                StrLclRet = objbl.FnKeyvaldtn(struniqueid, objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg))

                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If
                dss = New DataSet
                Dim strgrddesc As DataSet
                strgrddesc = New DataSet
                Dim strAuthreqd As String
                strAuthreqd = "N"
                ' Unlike modes M and N, verification reads the live data directly, without first
                ' checking for a pending record.
                StrLclRet = objdal.FuncSelCataData(struniqueid, strcatg, strbrid, strprid, strCataID, strAsondt)
                If StrLclRet(0) = "-1" Then
                    dssel = objtll.FnXMLToDS(StrLclRet(1), "")
                    dssel.DataSetName = "Newdataset"
                    dssel.Tables(0).TableName = "ITEMDET"
                    ds.Tables("TBLCONTROL").Rows(0)("GrdTimeBkt_GrdXml") = objtll.FnXMLInAttrFrmt(dssel)
                    Strgrid = ds.Tables("TBLCONTROL").Rows(0)("GrdTimeBkt_GrdXml")
                    Dim dsgrddet As New DataSet
                    dsgrddet = objtll.FnXMLToDS(Strgrid, "")

                    ds.Tables("TBLCONTROL").Rows(0)("GrdTimeBkt_GrdXml") = objtll.FnXMLInAttrFrmt(dsgrddet)
                    ds.Tables("TBLCONTROL").Rows(0)("oprtnBranch") = stroprbrid

                End If
                If StrLclRet(0) = "-1" Then
                    ds.DataSetName = "DETAIL"
                    StrLclRet(0) = "-1"
                    objsys.FnReturnRecStatusEnt(struniqueid, strLang, strMenuID, strScrMnVal, colnEntVar, strmode, stroprbrid, "Y", "N")
                    Ret = objdal.FnGetDescFld(struniqueid, strbrid, strprid, strCataID)
                    If Ret(0) = "-1" Then
                        dsdesc = objtll.FnXMLToDS(Ret(1), "")
                        ds.Tables("ALM_tTimeBktData").Rows(0)("DBrID") = dsdesc.Tables(1).Rows(0)("BrName")
                        ds.Tables("ALM_tTimeBktData").Rows(0)("DPrdID") = dsdesc.Tables(0).Rows(0)("PrdDesc")
                        ds.Tables("ALM_tTimeBktData").Rows(0)("DCataID") = dsdesc.Tables(2).Rows(0)("CatgName")
                    End If
                    Dim dsgurdet As New DataSet
                End If
                ' A "0" from the data read is reported as message P019, while ds is still
                ' returned.
                If StrLclRet(0) = "0" Then
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P019", "Process", objtll.FNReadResource("P019", strLang, "MSG"), "")
                End If
                StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                Return StrLclRet
            ElseIf strmode = "H" Then
                dss = New DataSet
                Dim strgrddesc As DataSet
                strgrddesc = New DataSet
                Dim strAuthreqd As String

                strAuthreqd = "Y"
                StrLclRet = objdal.FuncSelCataData(struniqueid, strcatg, strbrid, strprid, strCataID, strAsondt)
                If StrLclRet(0) = "-1" Then
                    dssel = objtll.FnXMLToDS(StrLclRet(1), "")
                    dssel.DataSetName = "Newdataset"
                    dssel.Tables(0).TableName = "ITEMDET"
                    ds.Tables("TBLCONTROL").Rows(0)("GrdTimeBkt_GrdXml") = objtll.FnXMLInAttrFrmt(dssel)
                    Strgrid = ds.Tables("TBLCONTROL").Rows(0)("GrdTimeBkt_GrdXml")
                    Dim dsgrddet As New DataSet
                    dsgrddet = objtll.FnXMLToDS(Strgrid, "")
                    Dim intRow As Integer
                    ' Each address is written into the row at the same index of dsgrddet. This
                    ' relies on dsgrddet being parsed from dssel, so that the two have the same
                    ' rows in the same order, and on the grid having an AuthAddress column.
                    For intRow = 0 To dssel.Tables(0).Rows.Count - 1
                        StrLclRet = objadd.FuncFetchAddDetail_H(struniqueid, dssel.Tables(0).Rows(intRow)("AuthID"), "AUTH", "")
                        If StrLclRet(0) = "-1" Then
                            dsadd = objtll.FnXMLToDS(StrLclRet(1), "")
                            dsadd.Tables(0).TableName = "ITEMDET"
                            dsgrddet.Tables(0).Rows(intRow)("AuthAddress") = objtll.FnXMLInAttrFrmt(dsadd)
                        Else
                            ' A failed address fetch is forced back to "-1", so that row keeps no
                            ' address and the read still counts as successful.
                            StrLclRet(0) = "-1"
                        End If
                    Next
                    ds.Tables("TBLCONTROL").Rows(0)("GrdTimeBkt_GrdXml") = objtll.FnXMLInAttrFrmt(dsgrddet)
                End If
                If StrLclRet(0) = "-1" Then
                    ds.DataSetName = "DETAIL"
                    StrLclRet(0) = "-1"
                    objsys.FnReturnRecStatusEnt(struniqueid, strLang, strMenuID, strScrMnVal, colnEntVar, strmode, stroprbrid, "Y", "N")
                    Dim dsOprdesc As DataSet
                    dsOprdesc = New DataSet
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If
            End If

        Catch ex As Exception
            objtxn.FuncCloseConnection(struniqueid)
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function
    ''' <summary>
    ''' Parses the message only to build the unique id, then asks objsys for the list named by
    ''' strpurpose, passing two empty collections, and returns the resulting DataSet as XML. No
    ''' connection is opened here.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strpurpose As String, ByVal strxml As String) As Object
        Try 'retrieve values from user control
            ds = New DataSet
            Dim collect As New Collection
            Dim collect1 As Collection
            Dim dsxml As New DataSet
            collect1 = New Collection
            objxml.FuncGetXMLString(strxml, colnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strMenuID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
            strDatetime = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strLang = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            struniqueid = strCrtdBy + strMenuID + strDatetime

            ds = objsys.FnRtnListItem(struniqueid, strpurpose, collect, collect1)
            Return objtll.FnDSToXML(ds)
        Catch ex As Exception
            Throw
        End Try
    End Function
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal blnAllowOverride As String = "false") As String()
        Dim dsresult As New DataSet
        ' These locals hide the class fields of the same names, so this method leaves the shared
        ' StrLclRet and dss untouched.
        Dim StrLclRet(2) As String
        Dim dss As New DataSet
        Try
            dsresult.DataSetName = "DETAIL"

            objxml.FuncGetXMLString(strxml, colnEntVar, dsresult, strerrmsg, _ScrXmlSchema)

            'retrieve entity values from xml message
            strconn = objconfig.GetCnStr 'connection string
            strMenuID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
            strDatetime = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strLang = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            struniqueid = strCrtdBy + strMenuID + strDatetime
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            ' A new screen starts with both the operating branch and the record's BrId set to the
            ' user's branch from the message. The result is always reported as "-1".
            dsresult.Tables("TBLCONTROL").Rows(0)("oprtnBranch") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            dsresult.Tables("ALM_tTimeBktData").Rows(0)("BrId") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            StrLclRet(0) = "-1"
            StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, dsresult, strerrmsg)
            Return StrLclRet
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal blnAllowOverride As String = "false") As Object
    End Function
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As String = "false") As String()
    End Function
    ''' <summary>
    ''' Adds ItmName as a string column to Tables(0) and sets it on every row. A blank ItmVal leaves
    ''' the new column unset. Columns.Add throws if a column of that name already exists in that
    ''' table, so each name may be assigned only once per dataset. The catch only rethrows.
    ''' </summary>
    Public Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String) As Object
        Try
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))

            For intIdx As Integer = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then DSet.Tables(0).Rows(intIdx)(ItmName) = ItmVal
            Next
        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Copied onto objbl before each validation call.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property
    ''' <summary>
    ''' Used in every FuncGetXMLString parse and handed to objbl, and to objdal in mode A.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property
End Class
