' Backs one maintenance screen whose header row sits in table FAS_tGLCatgMst and whose link rows
' travel as grid XML in TBLCONTROL.CatgHeadLnk_GrdXml. Each public method parses the incoming
' screen XML into colnEntVar and a dataset, builds a connection key from user, menu and date-time,
' and branches on the evOprtnTag operation tag. FnSetToDB validates, then stores directly or
' through the pending-approval queue, keeps drafts, rejects or approves, and commits one
' transaction only when the final status is "-1". FnFetchFrmDB loads the screen from the master,
' the pending queue, drafts or history. State passes between steps through instance fields, so the
' methods rely on one another's field assignments.
#Region "Imports"
Imports System.Collections.ObjectModel
Imports System.Data.SqlClient
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW
Imports System.Xml
Imports System.Environment
Imports WELNONO.DAL_WELNONO
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONO.BL_Address
#End Region
''' <summary>
''' Holds no constructor logic. Every helper object below is created with the instance, and every
''' public method reuses them together with the shared fields, so one instance carries values such
''' as ds, dsom, StrLclRet and struniqueid from one step of a call to the next.
''' </summary>
Public Class OM_CatgGLLink

#Region "Inherits"
    Dim objxml As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objsys As New DAL_WELNONO.clsWELNONO
    Dim objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
    Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    ''' <summary>
    ''' Business-rule layer. It gets ScrXmlSchema and ScrXmlCaption copied in before
    ''' FnRecordValidation or FnKeyvaldtn is called, and its status codes decide which save or fetch
    ''' branch runs.
    ''' </summary>
    Private objbl As New BL_CatgGLLink
    Dim objdal As New DAL_CatGLLink
    ''' <summary>
    ''' Connection and transaction manager keyed by the struniqueid string. Create, begin, commit,
    ''' rollback and close are all called with that same key, so the key must not change between
    ''' opening and closing within one call.
    ''' </summary>
    Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objtll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objconfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objadd As New DAL_Address
    ''' <summary>
    ''' Sequence generator used only by FuncGenDCataID (next value for a new record) and
    ''' FuncSetCataID (checks an entered value against the sequence).
    ''' </summary>
    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator

    ''' <summary>
    ''' These fields are overwritten at the start of FnSetToDB and FnFetchFrmDB from the incoming
    ''' XML. A field that the current path does not set keeps whatever an earlier call on this
    ''' instance left in it.
    ''' </summary>
    Dim strprdid, strerrmsg, _ScrXmlSchema As String
    Dim _ScrXmlCaption, HDNAdds, strscreenxml As String
    Dim strconn, strunqid As String
    ''' <summary>
    ''' Status arrays have three slots (indexes 0 to 2). Throughout this class slot 0 holds the
    ''' status code compared against "-1", "0", "1" and others, and slot 1 holds the message or
    ''' screen XML.
    ''' </summary>
    Dim StrRet(2), strdraft, strstatus As String
    Dim StrLclRet(2) As String
    Dim strchanges, strCataID, struniqueid, strmode As String
    Dim strCrtdBy, strCrtdDt, strScrChangXML, strScrMnVal, strLang, strscreen, strKeyFld, strPKID As String
    Dim strTblName, strid, strMsgID, strlinkid, strprid, strproductid As String
    Dim strtxnflag As String
    Dim straddxml, stradd As String
    Dim colnEntVar() As Collection
    Dim colparam, colmaster, colln As Collection
    Dim Strgrid, straddr, straddress, strXmladd, straccid, strsubid, strbrid As String
    Dim intj As Integer
    Dim strGrdDtls As String
    Dim StrMsgParam As String
    Dim strMenuID, strcatg, stroprbrid As String
    Dim Ret(2) As String
    Dim dsdesc As New DataSet
    Dim objAddrDCol As DataColumn
    Dim dss As DataSet
    Dim DsMst, objds, dsnew As New DataSet
    Dim dsobj As DataSet
    Dim objds1, dsapp, dsby, dsdraft, ds, dscashname, dsHis, dssel, ds1 As New DataSet
    Dim dssupd As DataSet
    Dim dsgur, dsadd As New DataSet
    Dim drflds As DataRow
    Dim dsgrid, dsAuth, dsom, dsGrdDtls, dsGrdTp, dstmp As New DataSet
    Dim dsAddrs As DataSet
    Dim dsaddss As New DataSet
    Dim inti, i As Integer
    Dim strAsondt As String
    Dim intAuthper As Integer
    Dim strDatetime As String
    Dim strchkapp(2) As String
    ''' <summary>
    ''' While _ParentMnuId is unset or empty (Nothing compares equal to "" in VB), the save paths
    ''' queue only this menu's pending entry. When it is set, a parent-menu entry built from
    ''' _ParentXML is queued first.
    ''' </summary>
    Dim _ParentMnuId, _ParentXML As String
    Dim tranmode1, tranmode2 As Boolean
    Dim strActionTag As String
    Dim strcatapurp As String
#End Region

#Region "DB"

    ''' <summary>
    ''' The function handles save, update, draft, reject and approve modes for the current screen
    ''' </summary>
    ''' <param name="strXml">Screen value xml is passed as input parameter</param>
    ''' <param name="blnAllowOverride">Its a boolean value used for the function to return error in console screen</param>
    ''' <returns>Save and update mode with error message xml returns as a out parameter</returns>
    Public Function FnSetToDB(ByVal strXml As String, Optional ByVal blnAllowOverride As String = "false") As String()

        Dim strapp As String
        Dim intcnt As Integer
        Dim strunauth As String
        Dim strDelRows As String
        Dim dsapproval As DataSet
        Dim dstem As DataSet
        Try

            ' colparam gets a new empty collection and strtxnflag is cleared, so the Catch block
            ' rolls back only if this call itself began a transaction.
            colparam = New Collection
            strtxnflag = ""
            dsby = New DataSet
            Dim dsDelRows As New DataSet

            ' Parses the screen XML. The evXxx values read below come from colnEntVar, and the
            ' table rows read below come from ds.
            objxml.FuncGetXMLString(strXml, colnEntVar, ds, strerrmsg, _ScrXmlSchema)

            strMenuID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
            strDatetime = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strLang = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            ' Connection key made by plain concatenation, for example user "U1", menu "M5" and
            ' date-time value "T9" give "U1M5T9". It is passed to every DAL, approval and draft
            ' call so that they share this call's connection and transaction.
            struniqueid = strCrtdBy & strMenuID & strDatetime
            ' Operation tag that selects the branch: NC, GC and MC save the record, NF and GF save
            ' a draft, R rejects and A approves. Any other tag skips all branches and returns
            ' StrLclRet as it stands.
            strmode = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")
            strconn = objconfig.GetCnStr

            ' The connection is opened before any table is read. The Finally block closes it on
            ' every exit, including the early return after a validation failure.
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            ' Draft primary key taken from the screen. It is used only when a GC save deletes its
            ' draft after success.
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            stroprbrid = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            ' The operating branch is written into ds before dsom is copied, so both the stored
            ' record and the returned screen carry it.
            ds.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = stroprbrid
            strCataID = ds.Tables("FAS_tGLCatgMst").Rows(0).Item("CatgId")
            strcatapurp = ds.Tables("FAS_tGLCatgMst").Rows(0).Item("CatgPurpId")
            ' Key of the record in the pending and draft stores, built as purpose, a bar, then id.
            ' For example CatgPurpId "P1" and CatgId "C7" give "P1|C7". It is rebuilt below
            ' whenever the id changes.
            strScrMnVal = ds.Tables("FAS_tGLCatgMst").Rows(0).Item("CatgPurpId") +
                                    "|" + ds.Tables("FAS_tGLCatgMst").Rows(0).Item("CatgId")
            strXml = objtll.FnDSToXML(ds)
            ' dsom is the copy that gets audit and approval columns and is sent to the DAL. ds
            ' keeps the screen shape and is what gets validated, queued and returned.
            dsom = ds.Copy()
            If strmode = "NC" Or strmode = "GC" Or strmode = "MC" Then
                objbl.ScrXmlSchema = _ScrXmlSchema
                objbl.ScrXmlCaption = _ScrXmlCaption
                ' Only new saves (NC) and saves from a draft (GC) run the sequence check. A modify
                ' (MC) keeps the id as entered.
                If strmode = "NC" Or strmode = "GC" Then
                    ' The sequence-checked id goes to dsom, which is stored, to ds, which is
                    ' validated, returned and queued, and to the queue key.
                    ds.Tables("FAS_tGLCatgMst").Rows(0).Item("CatgId") = FuncSetCataID(struniqueid, ds.Tables("FAS_tGLCatgMst").Rows(0).Item("CatgId"), "CataPurp", strcatapurp)
                    dsom.Tables("FAS_tGLCatgMst").Rows(0).Item("CatgId") = ds.Tables("FAS_tGLCatgMst").Rows(0).Item("CatgId")
                    strScrMnVal = strcatapurp + "|" + ds.Tables("FAS_tGLCatgMst").Rows(0).Item("CatgId")

                End If
                ' Validation result codes drive the rest: "0" returns the messages at once, before
                ' any transaction exists; "-1" leads to the insert path; "1" leads to the update
                ' path. Any other code runs neither path and reaches the final rollback.
                StrLclRet = objbl.FnRecordValidation(struniqueid, objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg))
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrLclRet
                ElseIf StrLclRet(0) = "-1" Then
                    'TO CHECK APPROVALB ISREQUIRED
                    strchkapp = objuna.FnChkApprv(struniqueid, strMenuID)
                    ' The transaction starts only after validation passes, and strtxnflag records
                    ' that it exists so the Catch block knows to roll it back.
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, IsolationLevel.ReadCommitted)
                    strtxnflag = "Y"

                    Strgrid = dsom.Tables("TBLCONTROL").Rows(0).Item("CatgHeadLnk_GrdXml")
                    objdal.ScrXmlSchema = _ScrXmlSchema
                    ' Result "0" from FnChkApprv makes the insert approved straight away with
                    ' automatic stamps. Any other result stores the record marked for edit and
                    ' queues the screen for approval.
                    If strchkapp(0) = "0" Then
                        dsadd = objtll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0).Item("CatgHeadLnk_GrdXml"), "")

                        'Making Grid XML in dataset format 
                        strGrdDtls = dsom.Tables("TBLCONTROL").Rows(0).Item("CatgHeadLnk_GrdXml")
                        dsGrdDtls = objtll.FnXMLToDS(strGrdDtls, "")
                        ' dsGrdTp keeps an untouched copy of the grid taken before any audit
                        ' columns are added.
                        dsGrdTp = dsGrdDtls.Copy

                        ''Adding a column for appr, decl and SendToEdit
                        FnAssignToDS(dsom, "Approve", "Y")
                        FnAssignToDS(dsom, "Reject", "N")
                        FnAssignToDS(dsom, "SendToEdit", "N")
                        FnAssignToDS(dsom, "CrtdBy", strCrtdBy)
                        FnAssignToDS(dsom, "CrtdDt", strDatetime)

                        ' With no approval step, the approval stamps take the save time and the
                        ' fixed approver "AUTO".
                        FnAssignToDS(dsom, "LstApprvdDt", strDatetime)
                        FnAssignToDS(dsom, "LstApprvdBy", "AUTO")

                        ' The same flags and stamps are put on every grid row, so the link rows
                        ' are stored with the same approval state as the header.
                        FnAssignToDS(dsGrdDtls, "Approve", "Y")
                        FnAssignToDS(dsGrdDtls, "Reject", "N")
                        FnAssignToDS(dsGrdDtls, "SendToEdit", "N")
                        FnAssignToDS(dsGrdDtls, "CrtdBy", strCrtdBy)
                        FnAssignToDS(dsGrdDtls, "CrtdDt", strDatetime)
                        FnAssignToDS(dsGrdDtls, "LstApprvdDt", strDatetime)
                        FnAssignToDS(dsGrdDtls, "LstApprvdBy", "AUTO")

                        'Making Grid data in Attribute format
                        dsom.Tables("TBLCONTROL").Rows(0).Item("CatgHeadLnk_GrdXml") = objtll.FnXMLInAttrFrmt(dsGrdDtls)
                        strapp = "Y"
                        StrLclRet = objdal.FuncInsCataData(struniqueid, objxml.FuncSetXMLString(colnEntVar, dsom, strerrmsg), strapp, blnAllowOverride)
                        strerrmsg = StrLclRet(1)

                    Else
                        ' Pending insert: the record is stored with Approve "N" and SendToEdit "Y"
                        ' and has no approval stamps until the A path runs.
                        strapp = "N"
                        'Making Grid XML in dataset format 
                        strGrdDtls = dsom.Tables("TBLCONTROL").Rows(0).Item("CatgHeadLnk_GrdXml")
                        dsGrdDtls = objtll.FnXMLToDS(strGrdDtls, "")
                        dsGrdTp = dsGrdDtls.Copy
                        'Adding a column for appr, decl and SendToEdit
                        FnAssignToDS(dsom, "Approve", "N")
                        FnAssignToDS(dsom, "Reject", "N")
                        FnAssignToDS(dsom, "SendToEdit", "Y")
                        FnAssignToDS(dsom, "CrtdBy", strCrtdBy)
                        FnAssignToDS(dsom, "CrtdDt", strDatetime)
                        FnAssignToDS(dsGrdDtls, "Approve", "N")
                        FnAssignToDS(dsGrdDtls, "Reject", "N")
                        FnAssignToDS(dsGrdDtls, "SendToEdit", "Y")
                        FnAssignToDS(dsGrdDtls, "CrtdBy", strCrtdBy)
                        FnAssignToDS(dsGrdDtls, "CrtdDt", strDatetime)
                        'Making Grid data in Attribute format
                        dsom.Tables("TBLCONTROL").Rows(0).Item("CatgHeadLnk_GrdXml") = objtll.FnXMLInAttrFrmt(dsGrdDtls)
                        StrLclRet = objdal.FuncInsCataData(struniqueid, objxml.FuncSetXMLString(colnEntVar, dsom, strerrmsg), strapp, blnAllowOverride)
                        strerrmsg = StrLclRet(1)

                        ' The queued copy is ds serialized. It has none of the audit columns that
                        ' were added only to dsom and its grid.
                        strScrChangXML = objtll.FnDSToXML(ds)

                        If StrLclRet(0) = "-1" Then
                            'inserting record in unauth table if appr is true
                            If Not _ParentMnuId = "" Then

                                StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, _ParentMnuId, strScrMnVal, stroprbrid)
                                If StrLclRet(0) = "0" Then
                                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, _ParentMnuId, strScrMnVal, stroprbrid, "", strCrtdBy, strDatetime, _ParentXML)
                                    If StrLclRet(0) = "-1" Then
                                        StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid, "", strCrtdBy, strDatetime, strScrChangXML)
                                    End If
                                Else
                                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid, "", strCrtdBy, strDatetime, strScrChangXML)
                                End If
                            Else
                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid, "", strCrtdBy, strDatetime, strScrChangXML)
                            End If
                        End If
                    End If
                Else

                    ' Modify path. The record exists in the master, so it is updated rather than
                    ' inserted.
                    If StrLclRet(0) = "1" Then
                        'To check if record in auth exists
                        strchkapp = objuna.FnChkApprv(struniqueid, strMenuID)
                        'Making Grid XML in dataset format 
                        strGrdDtls = dsom.Tables("TBLCONTROL").Rows(0).Item("CatgHeadLnk_GrdXml")
                        dsGrdDtls = objtll.FnXMLToDS(strGrdDtls, "")
                        dsGrdTp = dsGrdDtls.Copy
                        ' XML of rows deleted on the screen. It is reformatted into dsom only when
                        ' non-empty, so an empty value goes through unchanged.
                        strDelRows = dsom.Tables("TBLCONTROL").Rows(0).Item("CatgHeadLnk_DelRows")
                        dsDelRows = objtll.FnXMLToDS(strDelRows, "")
                        ' Modification stamps go onto both the header copy and every grid row,
                        ' whichever approval branch follows.
                        FnAssignToDS(dsom, "LSTMODDT", strDatetime)
                        FnAssignToDS(dsom, "LSTMODBY", strCrtdBy)
                        FnAssignToDS(dsGrdDtls, "LSTMODDT", strDatetime)
                        FnAssignToDS(dsGrdDtls, "LSTMODBY", strCrtdBy)


                        tranmode2 = objtxn.FuncBeginTransaction(struniqueid, IsolationLevel.ReadCommitted)
                        strtxnflag = "Y"

                        ' With no approval step the update is applied directly with unauth "N" and
                        ' approve "Y".
                        If strchkapp(0) = "0" Then  'If there is no record in auth
                            strunauth = "N"
                            strapp = "Y"

                            'Adding a column for appr, decl and SendToEdit
                            FnAssignToDS(dsom, "Approve", "Y")
                            FnAssignToDS(dsom, "SendToEdit", "N")
                            FnAssignToDS(dsGrdDtls, "Approve", "Y")
                            FnAssignToDS(dsGrdDtls, "SendToEdit", "N")

                            If Not strDelRows = "" Then
                                dsom.Tables("TBLCONTROL").Rows(0).Item("CatgHeadLnk_DelRows") = objtll.FnXMLInAttrFrmt(dsDelRows)
                            End If

                            'Making Grid data in Attribute format
                            ds.Tables("TBLCONTROL").Rows(0).Item("CatgHeadLnk_GrdXml") = objtll.FnXMLInAttrFrmt(dsGrdTp)
                            dsom.Tables("TBLCONTROL").Rows(0).Item("CatgHeadLnk_GrdXml") = objtll.FnXMLInAttrFrmt(dsGrdDtls)

                            ' The DAL takes these flags by position. Here it receives "N","Y"; the
                            ' pending path passes "Y","N", reject passes "R","N" and approve
                            ' passes "N","Y".
                            StrLclRet = objdal.FuncUpdCataData(struniqueid, objxml.FuncSetXMLString(colnEntVar, dsom, strerrmsg), blnAllowOverride, strunauth, strapp)

                        Else

                            'If there is record in auth marks the grid rows as updated
                            For inti = 0 To dsGrdTp.Tables(0).Rows.Count - 1
                                dsGrdTp.Tables(0).Rows(inti).Item("GrdRecStatus") = "U"
                            Next

                            FnAssignToDS(dsom, "Approve", "N")
                            FnAssignToDS(dsom, "SendToEdit", "Y")
                            FnAssignToDS(dsGrdDtls, "Approve", "N")
                            FnAssignToDS(dsGrdDtls, "SendToEdit", "Y")


                            ' Unlike the direct path, this grid is written back with FnDSToXML,
                            ' not in attribute format, before ds is serialized for the queue.
                            ds.Tables("TBLCONTROL").Rows(0).Item("CatgHeadLnk_GrdXml") = objtll.FnDSToXML(dsGrdTp)
                            If Not strDelRows = "" Then
                                dsom.Tables("TBLCONTROL").Rows(0).Item("CatgHeadLnk_DelRows") = objtll.FnXMLInAttrFrmt(dsDelRows)
                            End If

                            dstmp = dsGrdDtls.Copy
                            dsom.Tables("TBLCONTROL").Rows(0).Item("CatgHeadLnk_GrdXml") = objtll.FnXMLInAttrFrmt(dstmp)
                            ' Serialized after the grid was replaced, so the queued XML contains
                            ' the "U" row statuses.
                            strscreenxml = objtll.FnDSToXML(ds)

                            ' "0" means no pending entry exists for this key, so one is inserted
                            ' after the update. Any other result means an entry exists, and it is
                            ' overwritten through FnUpdateUnAuth.
                            StrRet = objuna.FnFetchFrmUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid)
                            If StrRet(0) = "0" Then


                                strunauth = "Y"
                                strapp = "N"
                                StrLclRet = objdal.FuncUpdCataData(struniqueid, objxml.FuncSetXMLString(colnEntVar, dsom, strerrmsg), blnAllowOverride, strunauth, strapp)

                                If StrLclRet(0) = "-1" Then

                                    'inserting record in unauth table if appr is true
                                    If Not _ParentMnuId = "" Then

                                        StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, _ParentMnuId, strScrMnVal, stroprbrid)
                                        If StrLclRet(0) = "0" Then

                                            StrLclRet = objuna.FnInsertUnAuth(struniqueid, _ParentMnuId, strScrMnVal, stroprbrid, "", strCrtdBy, strDatetime, _ParentXML)
                                            If StrLclRet(0) = "-1" Then
                                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid, "", strCrtdBy, strDatetime, strscreenxml)
                                                If Not StrLclRet(0) = "-1" Then
                                                End If
                                            Else
                                            End If
                                        Else
                                            StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid, "", strCrtdBy, strDatetime, strscreenxml)
                                            If Not StrLclRet(0) = "-1" Then
                                            End If
                                        End If
                                    Else
                                        StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid, "", strCrtdBy, strDatetime, strscreenxml)
                                        If Not StrLclRet(0) = "-1" Then
                                        End If
                                    End If
                                End If
                            Else
                                strunauth = "Y"
                                strapp = "N"
                                ' The master update runs first, and the existing pending entry is
                                ' refreshed only when that update reports "-1".
                                StrLclRet = objdal.FuncUpdCataData(struniqueid, objxml.FuncSetXMLString(colnEntVar, dsom, strerrmsg), blnAllowOverride, strunauth, strapp)
                                If StrLclRet(0) = "-1" Then
                                    StrLclRet = objuna.FnUpdateUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid, "", strscreenxml, strCrtdBy, strDatetime)

                                End If
                            End If
                        End If

                        ' Only NC and MC add a message here. GC gets no success message at this
                        ' point and may get P027 from the draft step below. The P001 text is
                        ' always read in "en-US", while E001 uses the user's language.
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
                End If

                ' After a successful save from a draft, the draft row is removed by its key. If
                ' the delete returns 0, the status becomes 0, so the whole save is rolled back and
                ' P027 is added.
                If strmode = "GC" And StrLclRet(0) = "-1" Then 'The part of the code deletes the draft from draft table based on the PKID column                
                    StrRet = objdraft.FnDeleteDraft(struniqueid, strPKID)
                    If StrRet(0) = 0 Then
                        strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P027", "PROCESS", objtll.FNReadResource("P027", strLang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(0) = 0
                    End If
                End If
                ' Commit only on a final status of "-1". Every other status undoes the master
                ' write and any pending-queue rows written in this transaction.
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If
                ' Whatever path ran, the reply is rebuilt from ds, so the caller gets the screen
                ' as validated, with any new id, plus the collected messages.
                StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                Return StrLclRet

                'Saving the screen as draft
            ElseIf strmode = "NF" Or strmode = "GF" Then
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, IsolationLevel.ReadCommitted)
                strtxnflag = "Y"
                strscreenxml = objtll.FnDSToXML(ds)
                strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                ' An empty draft key means the screen was not opened from a draft, so a new draft
                ' row is created. Otherwise the existing draft is overwritten by that key.
                If strPKID = "" Then
                    StrLclRet = objdraft.FnInsertDraft(struniqueid, strMenuID, strScrMnVal, stroprbrid, "", strscreenxml, strCrtdBy, strDatetime)
                Else
                    StrLclRet = objdraft.FnUpdateDraft(struniqueid, strPKID, "", strscreenxml, strCrtdBy, strDatetime)
                End If
                ' "-1" adds P005 and commits. Any other result adds P026 and rolls back.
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

                'Allow decline in approval system.
            ElseIf strmode = "R" Then
                ' Reject: the pending entry is handled by FnReject first. Only when that does not
                ' return "0" is the master updated with unauth "R" and approve "N".
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, IsolationLevel.ReadCommitted)
                strtxnflag = "Y"
                StrLclRet = objuna.FnReject(struniqueid, strMenuID, strScrMnVal, stroprbrid)

                strunauth = "R"
                strapp = "N"

                If Not StrLclRet(0) = "0" Then

                    Dim dsom1, dsGrdTp1 As New DataSet

                    ' The update works on a copy, so dsom keeps the screen grid as received. The
                    ' grid is only converted to attribute format; no flags are added.
                    dsom1 = dsom.Copy

                    strGrdDtls = dsom1.Tables("TBLCONTROL").Rows(0).Item("CatgHeadLnk_GrdXml")
                    dsGrdDtls = objtll.FnXMLToDS(strGrdDtls, "")
                    dsGrdTp1 = dsGrdDtls.Copy

                    dsom1.Tables("TBLCONTROL").Rows(0).Item("CatgHeadLnk_GrdXml") = objtll.FnXMLInAttrFrmt(dsGrdTp1)
                    StrLclRet = objdal.FuncUpdCataData(struniqueid, objxml.FuncSetXMLString(colnEntVar, dsom1, strerrmsg), blnAllowOverride, strunauth, strapp)
                End If

                ' P004 is added on "-1". Otherwise E001 is added and the rejection and any master
                ' update are rolled back.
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
                ' Approve in approval system
            ElseIf strmode = "A" Then
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, IsolationLevel.ReadCommitted)
                strtxnflag = "Y"
                ' Approve: result "1" returns a table whose first row holds the queued screen XML
                ' in column 0 and extra values in the remaining columns.
                StrLclRet = objuna.FnApprove(struniqueid, strMenuID, strScrMnVal, stroprbrid, strCrtdBy, strDatetime)

                If StrLclRet(0) = "1" Then
                    dsapproval = New DataSet
                    dstem = New DataSet
                    dsapproval = objtll.FnXMLToDS(StrLclRet(1), "")
                    dstem = objtll.FnXMLToDS(dsapproval.Tables(0).Rows(0).Item(0), "")
                    ' The queued screen replaces both working datasets, so what was queued, not
                    ' what the approver's screen sent, is stored and returned.
                    ds = dstem.Copy
                    dsom = dstem.Copy

                    dsadd = objtll.FnXMLToDS(dsom.Tables("TBLCONTROL").Rows(0).Item("CatgHeadLnk_GrdXml"), "")
                    ' Starts at index 1 to skip the screen XML column. Each further column becomes
                    ' a new column on the header. For example, columns (xml, X, Y) add X and Y
                    ' with row 0's values.
                    For intcnt = 1 To dsapproval.Tables(0).Columns.Count - 1
                        FnAssignToDS(dsom, dsapproval.Tables(0).Columns(intcnt).ToString, dsapproval.Tables(0).Rows(0).Item(intcnt))
                    Next
                    FnAssignToDS(dsom, "Approve", "Y")
                    FnAssignToDS(dsom, "Reject", "N")
                    FnAssignToDS(dsom, "SendToEdit", "N")

                    strDelRows = dsom.Tables("TBLCONTROL").Rows(0).Item("CatgHeadLnk_DelRows")
                    dsDelRows = objtll.FnXMLToDS(strDelRows, "")

                    strGrdDtls = dsom.Tables("TBLCONTROL").Rows(0).Item("CatgHeadLnk_GrdXml")
                    dsGrdDtls = objtll.FnXMLToDS(strGrdDtls, "")

                    FnAssignToDS(dsGrdDtls, "Approve", "Y")
                    FnAssignToDS(dsGrdDtls, "Reject", "N")
                    FnAssignToDS(dsGrdDtls, "SendToEdit", "N")

                    ' The same extra values are copied onto every grid row, as for the header.
                    For intcnt = 1 To dsapproval.Tables(0).Columns.Count - 1
                        FnAssignToDS(dsGrdDtls, dsapproval.Tables(0).Columns(intcnt).ToString, dsapproval.Tables(0).Rows(0).Item(intcnt))
                    Next


                    If Not strDelRows = "" Then
                        dsom.Tables("TBLCONTROL").Rows(0).Item("CatgHeadLnk_DelRows") = objtll.FnXMLInAttrFrmt(dsDelRows)
                    End If
                    dsom.Tables("TBLCONTROL").Rows(0).Item("CatgHeadLnk_GrdXml") = objtll.FnXMLInAttrFrmt(dsGrdDtls)

                    objdal.ScrXmlSchema = _ScrXmlSchema

                    strunauth = "N"
                    strapp = "Y"
                    ' Final state: unauth "N", approve "Y", with the header and grid flags set to
                    ' Approve "Y" and SendToEdit "N".
                    StrLclRet = objdal.FuncUpdCataData(struniqueid, objxml.FuncSetXMLString(colnEntVar, dsom, strerrmsg), blnAllowOverride, strunauth, strapp)
                    If StrLclRet(0) = "-1" Then
                        ' Runs only after the master update succeeds. A failure rolls back the
                        ' update too.
                        StrLclRet = objuna.FnDeleteUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid)

                    End If

                    ' P003 on full success. E001 when either the update or the queue delete
                    ' failed.
                    If StrLclRet(0) = "-1" Then
                        strMsgID = "P003"
                    Else
                        strMsgID = "E001"
                    End If

                Else
                    ' Other approval results map to messages. "2" is turned into "-1", so it
                    ' commits with P003. "3", "4" and "5" keep their codes and therefore roll
                    ' back.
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
                ' The message text is always read in "en-US", not in strLang.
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
            ' The rollback runs only when this call had begun a transaction. The exception is then
            ' rethrown unchanged to the caller.
            If strtxnflag = "Y" Then
                objtxn.FuncRollbackTransaction(struniqueid)
                objtxn.FuncCloseConnection(struniqueid)
            End If
            Throw
        Finally
            ' Runs on every exit, including the early validation return, so the connection opened
            ' for this key is always closed.
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function

    ''' <summary>
    ''' The function fetches the record of the current screen from master, unauth or draft based on the mode
    ''' </summary>
    ''' <param name="strxml">Screen value and mode of the screen  is passed as input parameter</param>
    ''' <param name="blnAllowOverride">A boolean value used for the function to return error in console screen</param>
    ''' <returns>Fetched screen xml returns as an out parameter</returns>
    ''' <remarks></remarks>
    Public Function FnFetchFrmDB(ByVal strxml As String, Optional ByVal blnAllowOverride As String = "false") As String()
        Try

            colparam = New Collection
            colmaster = New Collection
            ' Parses the screen XML into colnEntVar and ds. The branch code, key and ids below are
            ' read from them.
            objxml.FuncGetXMLString(strxml, colnEntVar, ds, strerrmsg, _ScrXmlSchema)
            Dim dss1 As DataSet

            strconn = objconfig.GetCnStr
            strMenuID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
            strDatetime = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strLang = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            stroprbrid = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            struniqueid = strCrtdBy & strMenuID & strDatetime

            ds.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = stroprbrid
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            ' The same "purpose|id" key used by FnSetToDB, so fetches find the pending entries
            ' that saves wrote.
            strScrMnVal = ds.Tables("FAS_tGLCatgMst").Rows(0).Item("CatgPurpId") + _
                                        "|" + ds.Tables("FAS_tGLCatgMst").Rows(0).Item("CatgId")
            strcatapurp = ds.Tables("FAS_tGLCatgMst").Rows(0).Item("CatgPurpId")
            strCataID = ds.Tables("FAS_tGLCatgMst").Rows(0).Item("CatgId")
            strmode = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")
            strTblName = ds.Tables(0).TableName
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strcatg = ds.Tables("FAS_tGLCatgMst").Rows(0).Item("CatgPurpId")
            Dim dstmp As DataSet

            dss = New DataSet
            dss1 = New DataSet

            'Checks for exists in unauth and master
            If strmode = "M" Or strmode = "N" Then
                objbl.ScrXmlSchema = _ScrXmlSchema
                objbl.ScrXmlCaption = _ScrXmlCaption

                StrLclRet = objbl.FnKeyvaldtn(struniqueid, objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg))
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrLclRet

                Else

                    ' "-1" means the key is in neither the master nor the pending store. For N a
                    ' fresh id is generated, using the purpose value as the sequence location, and
                    ' the screen is returned for entry.
                    If StrLclRet(0) = "-1" Then
                        'Key deatils doesnot exists in master and unauth
                        objbl.ScrXmlSchema = _ScrXmlSchema
                        If strmode = "N" Then
                            ds.Tables("FAS_tGLCatgMst").Rows(0).Item("CatgId") = FuncGenDCataID(struniqueid, "CataPurp", strcatg)
                        End If
                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                        ds.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = stroprbrid
                        StrLclRet(0) = "-1"
                        Return StrLclRet

                    ElseIf StrLclRet(0) = "1" Then

                        'Checks if record is present in unauth if strmode is modify
                        StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid)

                        ' With no unauth entry, the stored links are loaded. With none stored either,
                        ' the screen goes back as entered and is reported as "-1".
                        If StrLclRet(0) = "0" Then

                            Dim strGB As String

                            strGB = "N"
                            ' Loads the stored link rows. CatgName is read from the first row only
                            ' and copied to the header, so every row is expected to carry the same
                            ' name.
                            StrLclRet = objdal.FuncSelCataData(struniqueid, strcatapurp, strCataID)
                            If StrLclRet(0) = "-1" Then
                                dssel = objtll.FnXMLToDS(StrLclRet(1), "")
                                ds.Tables("FAS_tGLCatgMst").Rows(0).Item("CatgName") = dssel.Tables(0).Rows(0).Item("CatgName")
                                ' Renamed so that FnXMLInAttrFrmt produces grid XML with ITEMDET
                                ' rows. The grid then goes through a second parse and reformat
                                ' pass before it is stored in TBLCONTROL.
                                dssel.DataSetName = "Newdataset"
                                dssel.Tables(0).TableName = "ITEMDET"
                                ds.Tables("TBLCONTROL").Rows(0).Item("CatgHeadLnk_GrdXml") = objtll.FnXMLInAttrFrmt(dssel)
                                Strgrid = ds.Tables("TBLCONTROL").Rows(0).Item("CatgHeadLnk_GrdXml")
                                dss1 = New DataSet
                                dss1 = objtll.FnXMLToDS(Strgrid, "")
                                ds.Tables("TBLCONTROL").Rows(0).Item("CatgHeadLnk_GrdXml") = objtll.FnXMLInAttrFrmt(dss1)

                                ds.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = stroprbrid
                            Else
                                StrLclRet(0) = "-1"
                                StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                                Return StrLclRet
                            End If

                            If StrLclRet(0) = "-1" Then
                                ds.DataSetName = "DETAIL"
                                StrLclRet(0) = "-1"
                                ' Record-status flags "Y","N" mark a record loaded from the
                                ' master. The pending branch below passes "N","N".
                                objsys.FnReturnRecStatusEnt(struniqueid, strLang, strMenuID, strScrMnVal, colnEntVar, strmode, stroprbrid, "Y", "N")
                                StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                                Return StrLclRet
                            End If
                        ElseIf StrLclRet(0) = "6" Then
                            strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P009", "Process", objtll.FNReadResource("P009", strLang, "MSG"), "")
                            StrLclRet(1) = strerrmsg
                            StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                            Return StrLclRet
                        ElseIf Not StrLclRet(0) = "0" Then
                            ' A pending entry exists. Its column 0 holds a full screen XML, which
                            ' is returned in place of the request with only OprBrID restamped.
                            dss = objtll.FnXMLToDS(StrLclRet(1), "")
                            dss1 = objtll.FnXMLToDS(dss.Tables(0).Rows(0).Item(0), "")
                            ' If the queued screen's first table has no rows, no branch returns
                            ' and the function ends by returning Nothing.
                            If dss1.Tables(0).Rows.Count > 0 Then

                                objsys.FnReturnRecStatusEnt(struniqueid, strLang, strMenuID, strScrMnVal, colnEntVar, strmode, stroprbrid, "N", "N")

                                dss1.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = stroprbrid

                                StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, dss1, strerrmsg)

                                Return StrLclRet
                            End If
                        End If
                    End If
                End If
            ElseIf strmode = "G" Then
                'strmode for getting draft in screens
                StrLclRet = objdraft.FnGetDraft(struniqueid, strPKID)
                dsdraft = objtll.FnXMLToDS(StrLclRet(1), "")
                If dsdraft.Tables(0).Rows.Count > 0 Then
                    dsdraft = objtll.FnXMLToDS(dsdraft.Tables(0).Rows(0).Item(0), "")
                    ds = dsdraft.Copy
                    ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                    ds.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = stroprbrid
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If

            ElseIf strmode = "U" Then
                'Checking of fields in unauth while fetching
                If strPKID = "-1" Then
                    StrLclRet(0) = "0"
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "V017", "PROCESS", objtll.FNReadResource("V017", strLang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If
                ' Fetches the pending entry by primary key. Row 0, column 0 holds the queued
                ' screen XML that is returned.
                StrLclRet = objuna.FnGETUnAuth(struniqueid, strPKID)
                dss = objtll.FnXMLToDS(StrLclRet(1), "")
                dsnew = objtll.FnXMLToDS(dss.Tables(0).Rows(0).Item(0), "")

                objsys.FnReturnRecStatusEnt(struniqueid, strLang, strMenuID, strScrMnVal, colnEntVar, strmode, stroprbrid, "N", "N")

                dsnew.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = stroprbrid
                StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, dsnew, strerrmsg)
                Return StrLclRet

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
                dss1 = New DataSet
                Dim strunauth As String
                strunauth = "N"
                StrLclRet = objdal.FuncSelCataData(struniqueid, strcatapurp, strCataID)

                If StrLclRet(0) = "-1" Then

                    dssel = objtll.FnXMLToDS(StrLclRet(1), "")
                    ds.Tables("FAS_tGLCatgMst").Rows(0).Item("CatgName") = dssel.Tables(0).Rows(0).Item("CatgName")
                    ' Here CatgName is removed from the grid after being copied to the header; the
                    ' N and M path above keeps it in the grid.
                    dssel.Tables(0).Columns.Remove("CatgName")
                    dssel.DataSetName = "NewDataSet"
                    dssel.Tables(0).TableName = "ITEMDET"
                    ds.Tables("TBLCONTROL").Rows(0).Item("CatgHeadLnk_GrdXml") = objtll.FnXMLInAttrFrmt(dssel)

                    Strgrid = ds.Tables("TBLCONTROL").Rows(0).Item("CatgHeadLnk_GrdXml")
                    dss1 = New DataSet
                    dss1 = objtll.FnXMLToDS(Strgrid, "")
                    ds.Tables("TBLCONTROL").Rows(0).Item("CatgHeadLnk_GrdXml") = objtll.FnXMLInAttrFrmt(dss1)
                    ds.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = stroprbrid

                End If
                If StrLclRet(0) = "-1" Then
                    ds.DataSetName = "DETAIL"
                    StrLclRet(0) = "-1"
                    objsys.FnReturnRecStatusEnt(struniqueid, strLang, strMenuID, strScrMnVal, colnEntVar, strmode, stroprbrid, "Y", "N")
                    Dim dntemp As New DataSet
                End If

                ' "0" from the select adds P019. Any status is returned with the screen as it
                ' stands.
                If StrLclRet(0) = "0" Then
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P019", "Process", objtll.FNReadResource("P019", strLang, "MSG"), "")
                End If
                StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                Return StrLclRet

            ElseIf strmode = "H" Then
                dss = New DataSet
                dss1 = New DataSet
                Dim strGB As String
                strGB = "Y"
                StrLclRet = objdal.FuncSelCataData(struniqueid, strcatapurp, strCataID)

                If StrLclRet(0) = "-1" Then

                    dssel = objtll.FnXMLToDS(StrLclRet(1), "")
                    dssel.DataSetName = "Newdataset"
                    dssel.Tables(0).TableName = "ITEMDET"
                    ds.Tables("TBLCONTROL").Rows(0).Item("CatgHeadLnk_GrdXml") = objtll.FnXMLInAttrFrmt(dssel)

                    Strgrid = ds.Tables("TBLCONTROL").Rows(0).Item("CatgHeadLnk_GrdXml")
                    dstmp = New DataSet
                    dstmp = objtll.FnXMLToDS(Strgrid, "")
                    Dim intj As Integer
                    ' Assumes the reparsed dstmp has the same rows in the same order as dssel,
                    ' since row intj of one is matched to row intj of the other. A failed address
                    ' lookup leaves that row's address unchanged and forces the status back to
                    ' "-1", so the loop continues and the fetch still succeeds.
                    For intj = 0 To dssel.Tables(0).Rows.Count - 1
                        StrLclRet = objadd.FuncFetchAddDetail_H(struniqueid, dssel.Tables(0).Rows(intj).Item("AuthID"), "AUTH", "")
                        If StrLclRet(0) = "-1" Then
                            dsadd = objtll.FnXMLToDS(StrLclRet(1), "")
                            dsadd.Tables(0).TableName = "ITEMDET"
                            dstmp.Tables(0).Rows(intj).Item("AuthAddress") = objtll.FnXMLInAttrFrmt(dsadd)
                        Else
                            StrLclRet(0) = "-1"
                        End If
                    Next
                    ds.Tables("TBLCONTROL").Rows(0).Item("CatgHeadLnk_GrdXml") = objtll.FnXMLInAttrFrmt(dstmp)
                End If

                If StrLclRet(0) = "-1" Then
                    ds.DataSetName = "DETAIL"
                    StrLclRet(0) = "-1"

                    objsys.FnReturnRecStatusEnt(struniqueid, strLang, strMenuID, strScrMnVal, colnEntVar, strmode, stroprbrid, "Y", "N")
                    Dim dntemp As New DataSet
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If

            End If
        Catch ex As Exception
            ' Closes the connection and rethrows. Finally then runs the close again for the same
            ' key.
            objtxn.FuncCloseConnection(struniqueid)
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function

    ''' <summary>
    ''' The function returns the list items for the given purpose
    ''' </summary>
    ''' <param name="strpurpose">The purpose of the list is passed as input parameter</param>
    ''' <returns>List items are returned as xml</returns>
    ''' <remarks></remarks>
    Public Function FnRtnListItem(ByVal strpurpose As String, ByVal strxml As String)
        ' No connection is opened here. The call reads only the user context for the key and
        ' delegates to objsys with empty key and description collections.
        Try
            ds = New DataSet
            Dim colKey As New Collection
            Dim dsDescList As New DataSet
            Dim colDesc As New Collection
            objxml.FuncGetXMLString(strxml, colnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strMenuID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
            strDatetime = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strLang = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            struniqueid = strCrtdBy & strMenuID & strDatetime

            ds = objsys.FnRtnListItem(struniqueid, strpurpose, colKey, colDesc)
            ' The function has no As clause, so the XML string is returned as Object.
            Return objtll.FnDSToXML(ds)
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Builds the blank screen: the parsed dataset is named DETAIL, stamped with the branch and
    ''' returned with status "-1".
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal blnAllowOverride As String = "false") As String()
        Try
            Dim dsd As New DataSet
            Dim strarrduptype(2) As String
            Dim dsadd As New DataSet
            dsd.DataSetName = "DETAIL"
            objxml.FuncGetXMLString(strxml, colnEntVar, dsd, strerrmsg, _ScrXmlSchema)

            strconn = objconfig.GetCnStr
            strMenuID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
            strDatetime = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strLang = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            struniqueid = strCrtdBy & strMenuID & strDatetime

            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            dsd.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            strarrduptype(0) = "-1"
            strarrduptype(1) = objxml.FuncSetXMLString(colnEntVar, dsd, strerrmsg)

            Return strarrduptype
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function

    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal blnAllowOverride As String = "false")

    End Function


    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As String = "false") As String()

    End Function

#End Region

    ''' <summary>
    ''' Adds a String column named ItmName to the first table, then sets it on every row. An empty
    ''' ItmVal leaves the new column DBNull in every row. For example, ("Approve","Y") on a grid of
    ''' 3 rows sets 3 cells to "Y". A name that already exists makes Columns.Add throw
    ''' DuplicateNameException, which is rethrown.
    ''' </summary>
    Public Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            Dim intRangeLn As Integer
            For intRangeLn = 0 To DSet.Tables(0).Rows.Count - 1
                If Not ItmVal = "" Then
                    DSet.Tables(0).Rows(intRangeLn).Item(ItmName) = ItmVal
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Caption text copied to objbl before validation in FnSetToDB and FnFetchFrmDB.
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
    ''' Schema copied to objbl and objdal before validation and storage. The same field is passed to
    ''' FuncGetXMLString when the screen XML is parsed.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property

    ''' <summary>
    ''' the function for generate masterid 
    ''' </summary>
    ''' <param name="strunqid">system genarated uniqueid for the user</param>
    ''' <param name="strpurpose">purpose of getting a new id/popup type</param>
    ''' <param name="strLocation">location key passed to the sequence generator</param>
    ''' <returns>The next id</returns>
    ''' <remarks></remarks>
    Public Function FuncGenDCataID(ByVal strunqid As String, ByVal strpurpose As String, ByVal strLocation As String) As String
        Dim DatasetAccId, DatasetInternal As DataSet
        Try
            DatasetAccId = New DataSet
            DatasetInternal = New DataSet
            DatasetAccId = objtll.FnXMLToDS(objSeqGen.GetNextValue(strunqid, strpurpose, strLocation), "")
            If DatasetAccId.Tables.Count > 0 Then
                If DatasetAccId.Tables(0).Rows.Count > 0 Then
                    Return DatasetAccId.Tables(0).Rows(0).Item("Value")
                End If
            End If
        Catch ex As Exception
            Throw
        Finally

        End Try
    End Function

    ''' <summary>
    ''' the function for set unique id of given master id  
    ''' </summary>
    ''' <param name="strunqid">system genarated uniqueid for the user</param>
    ''' <param name="strCurVal">custom defined id as external reference if any as input parameter</param>
    ''' <param name="strpurpose">purpose of SET a new id/popup type</param>
    ''' <param name="strlocation">location key passed to the sequence generator</param>
    ''' <returns>To set next custom defined id</returns>
    ''' <remarks></remarks>
    Public Function FuncSetCataID(ByVal strunqid As String, ByVal strCurVal As String, ByVal strpurpose As String, ByVal strlocation As String) As String
        Dim DatasetAccId, DatasetInternal As DataSet
        Try
            DatasetAccId = New DataSet
            DatasetInternal = New DataSet

            DatasetInternal = objtll.FnXMLToDS(objSeqGen.SetNextValue(strunqid, strCurVal, strpurpose, "", strlocation), "")
            If DatasetInternal.Tables(0).Rows(0).Item("Changed") <> "0" Then
                Return DatasetInternal.Tables(0).Rows(0).Item("Value")
            Else
                Return strCurVal
            End If
        Catch ex As Exception
            Throw
        Finally

        End Try
    End Function

End Class
