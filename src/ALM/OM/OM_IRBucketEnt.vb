' Handles one screen's requests for a single row of table ALM_tIRBktEnt, which carries lower and
' upper percentage limits, exchanged as XML. Each public entry point parses the request into the
' shared dsOM DataSet and the ColnEntVar collection, reads the operation tag, and sends the work
' to a private handler. Fetches run FnFetchFrmDB → FnView → FnFetchDetls or FnFetchHDU. Saves run
' FnSetToDB → FnConfirm → FnSetDetl, FnApprove or FnReject, or else FnSetDraft, and each save
' commits only when its chain ends with status "-1". Every handler returns a three-slot string
' array: slot 0 holds the status and slot 1 the response XML, rebuilt from ColnEntVar, dsOM and
' the accumulated StrErrMsg. The private handlers read context fields that the public dispatchers
' set first, so overlapping calls on one instance would overwrite each other's state.
Imports WELNONO.ALM.BL
Imports WELNONO.ALM.DAL

Namespace ALM.OM
Public Class OM_IRBucketEnt
#Region "VAR DECLARATION"
    ''' <summary>
    ''' Working DataSet parsed from the request XML; handlers expect tables ALM_tIRBktEnt,
    ''' TBLCONTROLDEF, TBLOMTASK and TBLCONTROL. Several handlers replace it outright, and it is
    ''' what FuncSetXMLString serializes back into the response.
    ''' </summary>
    Private dsOM As DataSet
    ''' <summary>
    ''' Request context filled by FuncGetXMLString, read through FnRtnEntColValue with "ev…" keys
    ''' and changed through FnChngEntColValues, so status values written here travel out with the
    ''' response.
    ''' </summary>
    Private ColnEntVar() As Collection
    Private strLang As String
    ''' <summary>
    ''' "Y" while a transaction opened by a save handler is pending; catch blocks roll back only
    ''' when it is "Y", and every commit or rollback sets it back to "N".
    ''' </summary>
    Private strTxnFlg As String = "N"
    ''' <summary>
    ''' HDU_PK_ID from TBLCONTROLDEF; FnFetchHDU uses it as the draft or queue key, and after a GC
    ''' save FnSetDetl uses it to delete the draft.
    ''' </summary>
    Private strKeyID As String
    ''' <summary>
    ''' Holds the request's IRBktID and is passed as the record key to every unauthorized-queue and
    ''' record-status call.
    ''' </summary>
    Private strScrMVal As String ' Dynamic/Variable 
    Private strConn As String
    ''' <summary>
    ''' Message list built up through FuncAppendMessage and embedded in each response by
    ''' FuncSetXMLString; some paths replace it with a callee's slot 1 instead of appending.
    ''' </summary>
    Private StrErrMsg As String
    Private XMLSchema As String
    Private ScrCaptnSchema As String
    Private strScrID As String
    Private strUsrID As String
    ''' <summary>
    ''' Branch ID set by FnFetchHDU and FnChkRtnDS; a separate field from strOprBrID, which the
    ''' public entry points fill and FnSetDraft reads.
    ''' </summary>
    Private OprBrID As String
    Private strOprBrID As String
    Private strOPRTN As String
    Private strMnuID As String
    ''' <summary>
    ''' Comes from evDateTime in most paths, but FnDeleteFrmDB reads it from evLogDt.
    ''' </summary>
    Private strLogDt As String
    ''' <summary>
    ''' Key under which objTxn holds the connection and transaction; every begin, commit, rollback
    ''' and close for one request has to pass the same string.
    ''' </summary>
    Private strUnqID As String
    Private strTName As String
    Private strslabID As String
    ''' <summary>
    ''' Set only in FnDeleteFrmDB, where it forms the last part of that method's connection key.
    ''' </summary>
    Private strDatetime As String

    Private strLyears As String
    Private strLMon As String
    Private strLDay As String
    Private strUYears As String
    Private strUmon As String
    Private strUday As String
    Private strLAmt As String
    Private strUAmt As String
    ''' <summary>
    ''' Copy of the record queued for authorization by FnSetDetl; which flag columns it carries
    ''' depends on when the copy is taken.
    ''' </summary>
    Private dsUna As New DataSet
    Private strLper As String
    Private strUper As String
    ' to send sladetails in Unauthpruposes
    Private strslabdet As String

    ''' <summary>
    ''' When non-empty, FnSetUnAuthorize also queues an entry under this menu ID, using _ParentXML
    ''' as its payload.
    ''' </summary>
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String

    Dim objAdds As New DAL_Address
    Dim objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objDALBSy As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objBL As New WELNONO.ALM.BL.BL_IRBucketEnt
    Dim objDAL As New WELNONO.ALM.DAL.DAL_IRBucketEnt
    ''' <summary>
    ''' Connection and transaction holder; it opens, commits and closes by key string, so the key
    ''' each method builds decides which connection it uses.
    ''' </summary>
    Dim objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objDrafts As New WELNONOFRW.FRW.TTDraft.DAL_Draft

#End Region
#Region "Schema Read"
    ''' <summary>
    ''' Schema handed to every FuncGetXMLString call and copied into objBL before validation, so the
    ''' caller sets it before invoking any entry point.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return XMLSchema
        End Get
        Set(ByVal value As String)
            XMLSchema = value
        End Set
    End Property

    ''' <summary>
    ''' Caption schema; FnSetDetl reads the IRBktID caption from it for the P010 message, and the
    ''' validation handlers copy it into objBL.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return ScrCaptnSchema
        End Get
        Set(ByVal value As String)
            ScrCaptnSchema = value
        End Set
    End Property
#End Region
#Region "Getter/Setter"
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property
    ''' <summary>
    ''' Read by FnSetUnAuthorize; a non-empty value adds a parent queue entry before the record's
    ''' own entry.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property
    ''' <summary>
    ''' Payload stored with the parent queue entry that FnSetUnAuthorize inserts under ParentMnuId.
    ''' </summary>
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property
#End Region
#Region "Function Set To DB"
    ''' <summary>
    ''' Tag "N" draws a new IRBktID from sequence purpose "IRBKT" and returns the request with that
    ''' ID, while V, U, M, H and G go through FnView. Any other tag returns an array whose slots are
    ''' both Nothing. The connection opened here is closed in Finally even when a callee throws.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim ReturnArr(2) As String
            ' Populates ColnEntVar and dsOM from the request; the lines below read both, so this
            ' parse has to come first.
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            ' Row 0 of ALM_tIRBktEnt must exist. For "N" the row's ID is overwritten below, yet
            ' strScrMVal keeps the value that arrived in the request.
            strScrMVal = dsOM.Tables("ALM_tIRBktEnt").Rows(0)("IRBktID")
            ' Menu, then user, then timestamp: menu "M1", user "U1" and time "T" give "M1U1T".
            ' FnConfirm rebuilds the same string from these fields, whereas FnDeleteFrmDB puts the
            ' user first.
            strUnqID = strMnuID & strUsrID & strLogDt
            strConn = objBConfg.GetCnStr
            ' Downstream calls receive only strUnqID, so the connection has to be registered under
            ' that key before FnGenID or FnView runs.
            objTxn.FuncCreateConnection(strUnqID, strConn)

            Select Case strOPRTN
                Case "N"
                    strslabID = FnGenID(strUnqID, "IRBKT", "")
                    dsOM.Tables("ALM_tIRBktEnt").Rows(0)("IRBktID") = strslabID
                    ReturnArr(0) = "-1"
                    ' Response built from dsOM, which now carries the generated ID in IRBktID.
                    ReturnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Case "V", "U", "M", "H", "G"
                    ' FnView's array replaces ReturnArr outright, so its status and XML go back
                    ' unchanged.
                    ReturnArr = FnView(strUnqID, XMLStr)
            End Select


            Return ReturnArr
        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Opens no connection itself, because FnConfirm and FnSetDraft each open their own using the
    ''' context fields set here. Any tag outside the two Case lists returns an empty array.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim ReturnArr(2) As String


            ' Every handler reached from here parses XMLStr again, but the context fields set
            ' below are parsed only here and are reused to build strUnqID later.
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")

            Select Case strOPRTN
                Case "NC", "MC", "A", "GC", "R" 'GC is Draft Confirm
                    ReturnArr = FnConfirm(XMLStr, AllowOverride)
                Case "NF", "GF"
                    ReturnArr = FnSetDraft(XMLStr)
            End Select
            Return ReturnArr
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Function To Delete"
    ''' <summary>
    ''' Acts only on tag "D". First the record's approval state is checked, then its send-to-edit
    ''' state; when either check returns "-1", the queue entries for the record are deleted and the
    ''' row is updated from the request. A transaction opens for any tag, and only the "D" branch
    ''' commits or rolls it back.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim RetArr(2) As String
        Try
            RetArr = New String(2) {}
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            ' The timestamp used in the key below comes from evDateTime, but strLogDt is taken
            ' from evLogDt here, unlike the other entry points.
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strDatetime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strTName = "ALM_tIRBktEnt"

            ' User comes before menu here: user "U1", menu "M1" and time "T" give "U1M1T", which
            ' differs from the key the fetch and save paths build.
            strUnqID = strUsrID & strMnuID & strDatetime
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
            objBL.ScrXmlCaption = ScrCaptnSchema 'for set trans time 
            objBL.ScrXmlSchema = XMLSchema
            strScrMVal = dsOM.Tables(strTName).Rows(0)("IRBktID")
            Select Case strOPRTN
                Case "D"
                    ' Passes the row's IRBktID and Purpose columns; a "-1" result takes this
                    ' branch, and any other result falls through to the send-to-edit check.
                    RetArr(0) = objDAL.FnAcctEntApprvdChk(strUnqID, dsOM.Tables(strTName).Rows(0)("IRBktID"), dsOM.Tables(strTName).Rows(0)("Purpose"))
                    If RetArr(0) = "-1" Then
                        ' Any result other than "-1" stays in RetArr and leads to the rollback
                        ' below.
                        RetArr = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                        If RetArr(0) = "-1" Then
                            ' The request's own dataset, serialized with the context, is what gets
                            ' written.
                            RetArr = objDAL.FnUPDSlabInfo(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg), AllowOverride)
                            If RetArr(0) = "-1" Then
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                RetArr(1) = StrErrMsg
                            Else
                                ' The update's message is kept and the status forced to "0" so
                                ' that the transaction rolls back.
                                StrErrMsg = RetArr(1)
                                RetArr(0) = "0"
                            End If
                        End If
                    Else
                        'proceed checking Send To Edit
                        RetArr(0) = objDAL.FnAcctEntSendToEditChk(strUnqID, dsOM.Tables(strTName).Rows(0)("IRBktID"), dsOM.Tables(strTName).Rows(0)("Purpose"))
                        ' Repeats the same delete-queue-then-update sequence when the send-to-edit
                        ' check passes.
                        If RetArr(0) = "-1" Then
                            RetArr = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                            If RetArr(0) = "-1" Then
                                RetArr = objDAL.FnUPDSlabInfo(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg), AllowOverride)
                                If RetArr(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                Else
                                    StrErrMsg = RetArr(1)
                                    RetArr(0) = "0"
                                End If
                            End If
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objTTDepr.FNReadResource("V099", strLang, "MSG"), "") 'in progress or sent to edit pending
                        End If
                    End If
                    ' Commit happens only when the last step in the chain returned "-1".
                    If RetArr(0) = "-1" Then
                        objTxn.FuncCommitTransaction(strUnqID)
                    Else
                        objTxn.FuncRollbackTransaction(strUnqID)
                    End If
            End Select
            ' Slot 1 is always rebuilt from dsOM and StrErrMsg here, which overwrites the
            ' message-only value set in the success branches.
            RetArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return RetArr

        Catch ex As Exception
            ' Rolls back even when no transaction was begun, then rethrows; Finally still closes
            ' the connection.
            objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region

#Region "UI Events"
    ''' <summary>
    ''' Ctrl, EventName and AllowOverride are not read, and no connection is opened, so the reply is
    ''' only the parse and re-serialize round trip with status "-1".
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim NewDS As New DataSet
            Dim ReturnArr(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' The request is echoed back unchanged.
            ReturnArr(0) = "-1"
            ReturnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return ReturnArr
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Init Page"
    ''' <summary>
    ''' dsOM is reset before parsing so that no tables from an earlier call linger. Row 0 of
    ''' TBLCONTROL must exist to receive the caller's branch ID.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim ReturnArr(2) As String
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            ReturnArr(0) = "-1"
            ReturnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return ReturnArr
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Function get ListItem"
    ''' <summary>
    ''' The SLAB case has no body, so every purpose takes the same path. The empty ColnEntVarDef and
    ''' PoolTables collections go to objDALBSy, whose dataset replaces dsOM. Unlike the other entry
    ''' points, the result is a plain string from FnDSToXML rather than a status array built by
    ''' FuncSetXMLString, and no connection is opened here.
    ''' </summary>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal XMLStr As String) As String
        'Declarations
        Try
            Dim ColnEntVarDef As New Collection
            dsOM = New DataSet
            Dim PoolTables As New Collection
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strUnqID = strMnuID & strUsrID & strLogDt

            Select Case purpose
                Case "SLAB"
            End Select
            ' Initializes objDALBSy before the list lookup uses it.
            objDALBSy.FuncInitComp()
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, ColnEntVarDef, PoolTables)
            Return objTTDepr.FnDSToXML(dsOM)
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Comn function called Frm teh set"
    ''' <summary>
    ''' Rebuilds the same key as FnFetchFrmDB and opens the connection. The handlers it calls begin
    ''' and end their own transactions, and Finally closes the connection after they finish. For NC,
    ''' MC and GC, objBL validation runs first; when it returns "0", its array is returned without
    ''' saving.
    ''' </summary>
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Dim ReturnArr(2) As String

        Try
            strConn = objBConfg.GetCnStr
            strUnqID = strMnuID & strUsrID & strLogDt
            objTxn.FuncCreateConnection(strUnqID, strConn)
            If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Then
                objBL.ScrXmlSchema = XMLSchema
                ' ScrXmlCaption returns ScrCaptnSchema, so objBL gets the same caption schema that
                ' FnSetDetl uses.
                objBL.ScrXmlCaption = ScrXmlCaption
                ReturnArr = objBL.FnRecordValdtion(strUnqID, XMLStr)
                If ReturnArr(0) <> "0" Then
                    ReturnArr = FnSetDetl(strUnqID, XMLStr, AllowOverride)
                End If

            ElseIf strOPRTN = "A" Then
                ReturnArr = FnApprove(strUnqID, XMLStr, AllowOverride)
            ElseIf strOPRTN = "R" Then
                ReturnArr = FnReject(strUnqID, XMLStr, AllowOverride)
            End If

            Return ReturnArr
        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region

#Region "Function Set Details"
    ''' <summary>
    ''' Saves the record for NC, GC or MC. It copies dsOM into dsOM1 as the write payload, stamps
    ''' approval flags according to FnChkApprv, and computes the description. It then inserts (NC,
    ''' GC) or updates (MC), and after a successful save it queues dsUna when approval is still
    ''' needed. The parameter strUnqID shadows the field of the same name, and the response is
    ''' always built from dsOM, never from the stamped copy.
    ''' </summary>
    Private Function FnSetDetl(ByVal strUnqID As String, ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()

        Dim dsOM1 As DataSet
        Dim dsSlabret As DataSet

        Dim retArr2(2), ResArr(2) As String
        Dim i As Integer
        Dim SystemDateColumns As String
        Dim ReturnDetl() As String
        Dim xmlstring As String
        Try
            dsOM1 = New DataSet
            dsSlabret = New DataSet
            ReDim ReturnDetl(2)
            ReDim ResArr(2)
            ReDim retArr2(2)
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strScrMVal = dsOM.Tables("ALM_tIRBktEnt").Rows(0).Item("IRBktID")
            ' For GC this key identifies the draft that is deleted once the insert succeeds.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strslabdet = ""
            ' Stamping a separate copy keeps the added flag columns out of dsOM, so the response
            ' never contains them.
            dsOM1 = dsOM.Copy
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                ' Status "0" takes the auto-approved path; any other status stamps the record as
                ' pending with SENDTOEDIT "Y". The same check runs again after the save to decide
                ' whether to queue.
                ReturnDetl = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If ReturnDetl(0) = "0" Then
                    ' FnAssignToDS adds a new column to table 0 each time, so each flag column can
                    ' be added to dsOM1 only once.
                    FnAssignToDS(dsOM1, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsOM1, "LSTAPPRVDDT", strLogDt)
                    FnAssignToDS(dsOM1, "APPROVE", "Y")
                    FnAssignToDS(dsOM1, "REJECT", "N")
                    FnAssignToDS(dsOM1, "SENDTOEDIT", "N")
                    strslabdet = FnSlabDetails(dsOM1)
                    dsOM1.Tables("ALM_tIRBktEnt").Rows(0).Item("Description") = strslabdet
                    ' The queued copy is taken before CRTDBY and CRTDDT are added and before the
                    ' final ID is known, which is why its ID is set again further down.
                    dsUna = dsOM1.Copy()
                Else
                    ' An empty value still adds the column but skips the write, so LSTAPPRVDBY,
                    ' LSTAPPRVDDT and REJECT stay DBNull on this path.
                    FnAssignToDS(dsOM1, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsOM1, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsOM1, "APPROVE", "N")
                    FnAssignToDS(dsOM1, "REJECT", "")
                    FnAssignToDS(dsOM1, "SENDTOEDIT", "Y")
                    strslabdet = FnSlabDetails(dsOM1)
                    dsOM1.Tables("ALM_tIRBktEnt").Rows(0).Item("Description") = strslabdet
                    dsUna = dsOM1.Copy()
                End If
                FnAssignToDS(dsOM1, "CRTDBY", strUsrID)
                FnAssignToDS(dsOM1, "CRTDDT", strLogDt)

                ' The transaction begins only after the in-memory preparation; an exception before
                ' this point is rethrown without a rollback, because strTxnFlg is still "N".
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                strslabID = dsOM.Tables("ALM_tIRBktEnt").Rows(0).Item("IRBktID")
                ' SetNextValue can replace the requested ID. For example, with "A5" requested and
                ' Changed "1" with Value "A6", the row is saved as "A6" and a P010 message reports
                ' it.
                strslabID = FnSetID(strUnqID, strslabID, "IRBKT", "")
                If dsOM.Tables("ALM_tIRBktEnt").Rows(0).Item("IRBktID") <> strslabID Then
                    dsOM.Tables("ALM_tIRBktEnt").Rows(0).Item("IRBktID") = strslabID
                    Dim FieldCaption As String
                    FieldCaption = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrCaptnSchema, "ALM_tIRBktEnt", "IRBktID")
                    ' The P010 text takes the field caption twice, joined with "|", and the new ID
                    ' is appended after " : ".
                    FieldCaption = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(FieldCaption & "|" & FieldCaption, objTTDepr.FNReadResource("P010", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", FieldCaption & " : " & strslabID, "")
                End If
                ' dsOM1 is the copy that gets inserted and dsUna the one that gets queued, so both
                ' need the final ID as well as dsOM, which builds the response.
                dsOM1.Tables("ALM_tIRBktEnt").Rows(0).Item("IRBktID") = strslabID
                dsUna.Tables("ALM_tIRBktEnt").Rows(0).Item("IRBktID") = strslabID
                ' The queue calls in FnSetUnAuthorize read strScrMVal, so it must hold the final
                ' ID before they run.
                strScrMVal = dsOM.Tables("ALM_tIRBktEnt").Rows(0).Item("IRBktID")
                ReturnDetl = objDAL.FnInsSlabInfo(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM1, StrErrMsg), AllowOverride)
                ' StrErrMsg is replaced by the insert's slot 1 whether or not the insert
                ' succeeded.
                StrErrMsg = ReturnDetl(1)
                ' For GC, the draft is removed only after a successful insert and inside the same
                ' transaction, so a failed delete rolls back the insert as well.
                If strOPRTN = "GC" And ReturnDetl(0) = "-1" Then
                    ReturnDetl = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                    If ReturnDetl(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Error", _
                    objTTDepr.FNReadResource("P027", strLang, "MSG"), "")
                    Else
                        ' On a successful delete, slot 1 is restored to the accumulated message.
                        ReturnDetl(1) = StrErrMsg
                    End If
                End If
            ElseIf strOPRTN = "MC" Then
                ' Unlike NC, the description and the queued copy are made before the flags are
                ' stamped, so dsUna for MC has no APPROVE, SENDTOEDIT or LSTMOD columns.
                strslabdet = ""
                strslabdet = FnSlabDetails(dsOM1)
                dsOM1.Tables("ALM_tIRBktEnt").Rows(0).Item("Description") = strslabdet

                dsUna = dsOM1.Copy()
                ReturnDetl = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If ReturnDetl(0) = "0" Then
                    FnAssignToDS(dsOM1, "APPROVE", "Y")
                    FnAssignToDS(dsOM1, "SENDTOEDIT", "N")
                    FnAssignToDS(dsOM1, "REJECT", "N")
                    FnAssignToDS(dsOM1, "LSTMODDT", strLogDt)
                    FnAssignToDS(dsOM1, "LSTMODBY", strUsrID)
                Else
                    FnAssignToDS(dsOM1, "SENDTOEDIT", "Y")
                    FnAssignToDS(dsOM1, "REJECT", "N")
                    FnAssignToDS(dsOM1, "LSTMODDT", strLogDt)
                    FnAssignToDS(dsOM1, "LSTMODBY", strUsrID)
                End If
                ' The MC update gets its own transaction, begun only after the flags are set.
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                ReturnDetl = objDAL.FnUPDSlabInfo(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM1, StrErrMsg), AllowOverride)
                ' The update's message is kept only on success; on failure StrErrMsg stays as it
                ' was and the status leads to rollback.
                If ReturnDetl(0) = "-1" Then
                    StrErrMsg = ReturnDetl(1)
                End If
            End If
            If ReturnDetl(0) = "-1" Then
                ' "-1" means the record still needs authorization and is queued; any other status
                ' counts as already approved, and the save commits without queuing.
                ReturnDetl = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If ReturnDetl(0) = "-1" Then
                    ' The queued payload is dsUna serialized by FnDSToXML. strLogDt and strUsrID
                    ' become ModDt and ModBy, which FnSetUnAuthorize uses only when it updates an
                    ' existing entry.
                    ReturnDetl = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsUna), strUnqID, strOPRTN, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID"), strLogDt, strUsrID)
                    If ReturnDetl(0) = "0" Then
                        ' A failed queue write appends E002 and leaves status "0", so the saved
                        ' row rolls back as well.
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                    End If
                Else
                    ReturnDetl(0) = "-1"
                End If
            End If

            ' Commit or rollback is decided by the final status alone, and both branches return
            ' dsOM with StrErrMsg.
            If ReturnDetl(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                strTxnFlg = "N"
                retArr2(0) = "-1"
                retArr2(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                strTxnFlg = "N"
                retArr2(0) = "0"
                retArr2(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return retArr2
        Catch
            ' Rolls back only when a transaction from this method is still open, then rethrows.
            If (strTxnFlg = "Y") Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        Finally

        End Try

    End Function
#End Region

#Region "Function Approve"
    ''' <summary>
    ''' objUnAuth.FnApprove returns "1" together with a dataset whose first cell holds the queued
    ''' record's XML and whose remaining columns carry approval values. That record is rebuilt,
    ''' marked approved, written, and then removed from the queue. Status "2" counts as success with
    ''' P014, and "3", "4" and "5" map to their messages and roll back.
    ''' </summary>
    Private Function FnApprove(ByVal strUnqID As String, ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim SysMsgID As String
            Dim dsOM1, dsApr, NewDs As New DataSet
            Dim retArr2(2), ReturnArr(2) As String
            Dim i As Integer
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' Gives the same value FnConfirm passed in, because it is rebuilt from the same
            ' fields, so the transaction sits on the connection FnConfirm opened.
            strUnqID = strMnuID & strUsrID & strLogDt
            strScrMVal = dsOM.Tables("ALM_tIRBktEnt").Rows(0).Item("IRBktID")
            With objUnAuth
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                ReturnArr = .FnApprove(strUnqID, strMnuID, strScrMVal, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID"), strUsrID, strLogDt)
                If ReturnArr(0) = "1" Then
                    ' to set from EntitytoDS
                    dsApr = objTTDepr.FnXMLToDS(ReturnArr(1), "") 'Availing the records from TemPrcSet                
                    ' Cell (0,0) of the approval result is itself XML for the queued record, so it
                    ' is parsed a second time.
                    dsOM1 = objTTDepr.FnXMLToDS(dsApr.Tables(0).Rows(0)(0), "") 'Availing the records from TemPrcGet
                    ' dsOM becomes the queued record, so the response shows what was approved
                    ' rather than what the client sent.
                    dsOM = dsOM1.Copy
                    NewDs = dsOM1.Copy()
                    ' The loop starts at 1 because column 0 holds the embedded record; with
                    ' columns [record, X, Y], only X and Y are added to NewDs.
                    For i = 1 To dsApr.Tables(0).Columns.Count - 1
                        FnAssignToDS(NewDs, dsApr.Tables(0).Columns(i).ToString, dsApr.Tables(0).Rows(0)(i))
                    Next
                    ' FnAssignToDS always adds a column, so when the queued copy already has
                    ' Approve, the values are written into the existing Approve and SENDTOEDIT
                    ' columns instead.
                    If Not NewDs.Tables(0).Columns.Contains("Approve") Then
                        FnAssignToDS(NewDs, "APPROVE", "Y")
                        FnAssignToDS(NewDs, "SENDTOEDIT", "N")

                    Else
                        NewDs.Tables(0).Rows(0).Item("Approve") = "Y"
                        NewDs.Tables(0).Rows(0).Item("SENDTOEDIT") = "N"
                    End If
                    FnAssignToDS(NewDs, "REJECT", "N")
                    ReturnArr = objDAL.FnUPDSlabInfo(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, NewDs, StrErrMsg), AllowOverride)
                    If ReturnArr(0) = "-1" Then
                        If ReturnArr(0) = "-1" Then
                            ' The queue entry is removed only after the row update succeeds,
                            ' within the same transaction, so both happen or neither does.
                            ReturnArr = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID"))
                            If ReturnArr(0) = "-1" Then
                                SysMsgID = "P003"
                            Else
                                SysMsgID = "Err014"
                            End If
                        Else
                            SysMsgID = "Err014"
                        End If
                    Else
                        SysMsgID = "Err014"
                    End If
                Else
                    If ReturnArr(0) = "2" Then
                        SysMsgID = "P014"
                        ' Status "2" is turned into "-1" so that the commit below runs and P014 is
                        ' reported.
                        ReturnArr(0) = "-1"
                    ElseIf ReturnArr(0) = "3" Then
                        SysMsgID = "P007"
                    ElseIf ReturnArr(0) = "4" Then
                        SysMsgID = "V040"
                    ElseIf ReturnArr(0) = "5" Then
                        SysMsgID = "P008"
                    End If
                End If
            End With
            ' Whichever message ID was chosen above is appended with its resource text.
            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, SysMsgID, "PROCESS", objTTDepr.FNReadResource(SysMsgID, strLang, "MSG"), "")
            If ReturnArr(0) = "-1" Then
                retArr2(0) = "-1"
                objTxn.FuncCommitTransaction(strUnqID)
                strTxnFlg = "N"
            Else
                retArr2(0) = "0"
                objTxn.FuncRollbackTransaction(strUnqID)
                strTxnFlg = "N"
            End If
            ' Slot 1 carries dsOM, which after status "1" holds the approved record.
            retArr2(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return retArr2
        Catch
            If (strTxnFlg = "Y") Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        Finally

        End Try
    End Function

#End Region

#Region "Function Reject"
    ''' <summary>
    ''' The queue reject runs first; any result other than "0" goes on to mark the row REJECT "Y"
    ''' with modifier and date and update it. A final "-1" appends P004 and commits, and any other
    ''' status appends Err006 and rolls back. The response uses dsOM, so the added reject columns
    ''' are not returned.
    ''' </summary>
    Private Function FnReject(ByVal strUnqID As String, ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Dim i As Integer
        Dim retArr2 As String()
        Dim dsReject As DataSet
        Try
            dsReject = New DataSet
            retArr2 = New String(2) {}
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrMVal = dsOM.Tables("ALM_tIRBktEnt").Rows(0).Item("IRBktID")

            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = "Y"
            retArr2 = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID"))
            If retArr2(0) <> "0" Then
                ' The reject flags go on a copy so that dsOM, which builds the response, stays as
                ' the request sent it.
                dsReject = dsOM.Copy()
                FnAssignToDS(dsReject, "REJECT", "Y")
                FnAssignToDS(dsReject, "LSTMODDT", strLogDt)
                FnAssignToDS(dsReject, "LSTMODBY", strUsrID)
                retArr2 = objDAL.FnUPDSlabInfo(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsReject, StrErrMsg), AllowOverride)
            End If
            If retArr2(0) = "-1" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTTDepr.FNReadResource("P004", strLang, "MSG"), "")
                objTxn.FuncCommitTransaction(strUnqID)
                strTxnFlg = "N"
            Else
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err006", "Error", objTTDepr.FNReadResource("Err006", strLang, "MSG"), "")
                objTxn.FuncRollbackTransaction(strUnqID)
                strTxnFlg = "N"
            End If
            retArr2(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return retArr2
        Catch
            If (strTxnFlg = "Y") Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        Finally

        End Try
    End Function
#End Region

#Region "Function SetDraft"
    ''' <summary>
    ''' Saves the whole request dataset as a draft. An empty HDU_PK_ID inserts a new draft under
    ''' menu, IRBktID and branch, and a non-empty one updates that draft. The description is cleared
    ''' to "" first, and the method opens, commits or rolls back, and closes its own connection.
    ''' </summary>
    Private Function FnSetDraft(ByVal Xmlstr As String) As String()
        Try
            Dim DraftId As String
            Dim ReturnArr(2), strDraftMsg As String
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strslabdet = ""
            ' The draft body is taken from dsOM before anything else is read, so it is the request
            ' exactly as parsed.
            strDraftMsg = objTTDepr.FnDSToXML(dsOM)
            strScrMVal = dsOM.Tables("ALM_tIRBktEnt").Rows(0).Item("IRBktID")
            strConn = objBConfg.GetCnStr
            ' Same key layout as the fetch and confirm paths, built from the fields FnSetToDB set.
            strUnqID = strMnuID & strUsrID & strLogDt
            DraftId = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            objTxn.FuncCreateConnection(strUnqID, strConn)
            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = "Y"
            With objDrafts
                If DraftId = "" Then
                    ReturnArr = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, strOprBrID, strslabdet, _
                    strDraftMsg, strUsrID, strLogDt)
                Else
                    ReturnArr = .FnUpdateDraft(strUnqID, DraftId, strslabdet, _
                    strDraftMsg, strUsrID, strLogDt)
                End If
            End With
            ' "-1" commits and appends P005; any other status rolls back and appends P026.
            If ReturnArr(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                strTxnFlg = "N"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strLang, "MSG"), "")
                ReturnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                strTxnFlg = "N"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Error", objTTDepr.FNReadResource("P026", strLang, "MSG"), "")
                ReturnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return ReturnArr
        Catch
            If (strTxnFlg = "Y") Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region

#Region "Common Function AssignToDS"
    ''' <summary>
    ''' Adds a string column named ItmName to the first table only, then writes ItmVal to every row
    ''' when ItmVal is not "". For example, passing "REJECT" with "" leaves a REJECT column of
    ''' DBNull values. Columns.Add throws DuplicateNameException when the name already exists, so
    ''' each name can be assigned once per DataSet. No return value is set, and callers ignore the
    ''' result.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            Dim IntCnt As Integer
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            For IntCnt = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(IntCnt).Item(ItmName) = ItmVal
                End If
            Next
        Catch
            Throw
        End Try
    End Function
#End Region

#Region "Common Function Seq"
    ''' <summary>
    ''' Asks the sequence for its next value under strPurpose and returns column Value of the first
    ''' row. When the result has no table or no row, the function ends without a Return and yields
    ''' Nothing.
    ''' </summary>
    Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As String
        Try
            Dim objSeqDs As New DataSet
            Dim SeqNo As New DataSet
            objSeqDs = objTTDepr.FnXMLToDS(objSeqGen.GetNextValue(strUniqueID, strPurpose, strBrID))
            If objSeqDs.Tables.Count > 0 Then
                If objSeqDs.Tables(0).Rows.Count > 0 Then
                    Return objSeqDs.Tables(0).Rows(0).Item("Value")
                End If
            End If

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Offers strCurVal to SetNextValue; when the result's Changed column is anything but "0", its
    ''' Value replaces the ID, otherwise strCurVal is returned unchanged. Row 0 of table 0 must
    ''' exist, or the lookup throws.
    ''' </summary>
    Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As String
        Try
            Dim objSeqDs As New DataSet
            Dim dsSubSetID As New DataSet
            Dim strSubSetID As String

            dsSubSetID = objTTDepr.FnXMLToDS(objSeqGen.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID))

            If dsSubSetID.Tables(0).Rows(0).Item("Changed") <> "0" Then
                strSubSetID = dsSubSetID.Tables(0).Rows(0).Item("Value")
            Else
                strSubSetID = strCurVal
            End If
            Return strSubSetID
        Catch
            Throw
        End Try
    End Function
#End Region

#Region "Generate ID"
    ''' <summary>
    ''' Reads the sequence's current value first. When the sequence has no row or no table at all,
    ''' it initializes it with the fixed arguments shown and continues only when that returns more
    ''' than 0. It then takes the next value. When strOprn ends in "C" it also reserves that value
    ''' with SetNextValue, and if Changed comes back "1" it takes and reserves one more. For
    ''' example, "NC" reserves, while "N" returns the peeked value without reserving. Any empty
    ''' result leaves the return value Nothing.
    ''' </summary>
    Private Function FuncAcctID(ByVal UniqueId As String, _
                      ByVal strPurpose As String, Optional ByVal strBranchID As String = "", _
                      Optional ByVal strOprn As String = "", Optional ByVal strPrefix As String = "", _
                      Optional ByVal strSufix As String = "") As String

        Dim objSeqDs As New DataSet
        Dim dsGetNextVal As New DataSet
        Dim iRetSeq As Integer
        Dim ColnEntVarDef As New Collection
        ' This local collection shadows the class field ColnEntVar within this function.
        Dim ColnEntVar As New Collection
        Dim PoolTables As New Collection
        Dim strAcctID, strGetCurrentVal, strSetCurrentVal, strGetNextVal As String

        Try
            With objSeqGen
                strGetCurrentVal = .GetCurrentValue(UniqueId, strPurpose, strBranchID)
                objSeqDs = objTTDepr.FnXMLToDS(strGetCurrentVal)
                If objSeqDs.Tables.Count > 0 Then
                    If objSeqDs.Tables(0).Rows.Count > 0 Then
                        strGetNextVal = .GetNextValue(UniqueId, strPurpose, strPrefix, strSufix, strBranchID)
                        dsGetNextVal = objTTDepr.FnXMLToDS(strGetNextVal)
                        If dsGetNextVal.Tables.Count > 0 Then
                            If dsGetNextVal.Tables(0).Rows.Count > 0 Then
                                If Right(strOprn, 1) = "C" Then
                                    strSetCurrentVal = .SetNextValue(UniqueId, dsGetNextVal.Tables(0).Rows(0).Item("Value"), _
                                     strPurpose, dsGetNextVal.Tables(0).Rows(0).Item("ErrMsg"), strBranchID)
                                    If objTTDepr.FnXMLToDS(strSetCurrentVal).Tables(0).Rows(0).Item("Changed") = "1" Then
                                        strGetNextVal = .GetNextValue(UniqueId, strPurpose, strPrefix, strSufix, strBranchID)
                                        dsGetNextVal = objTTDepr.FnXMLToDS(strGetNextVal)
                                        If dsGetNextVal.Tables.Count > 0 Then
                                            If dsGetNextVal.Tables(0).Rows.Count > 0 Then
                                                strSetCurrentVal = .SetNextValue(UniqueId, dsGetNextVal.Tables(0).Rows(0).Item("Value"), _
                                                 strPurpose, dsGetNextVal.Tables(0).Rows(0).Item("ErrMsg"), strBranchID)
                                            End If
                                        End If
                                        strAcctID = objTTDepr.FnXMLToDS(strSetCurrentVal).Tables(0).Rows(0).Item("Value")
                                    Else
                                        strAcctID = objTTDepr.FnXMLToDS(strGetNextVal).Tables(0).Rows(0).Item("Value")
                                    End If
                                Else
                                    strAcctID = objTTDepr.FnXMLToDS(strGetNextVal).Tables(0).Rows(0).Item("Value")
                                End If
                            End If
                        End If
                    Else
                        ' Same steps as the no-table branch below, taken when the current-value
                        ' result has a table but no rows.
                        iRetSeq = .InitializeSeqProperties(UniqueId, strPurpose, 1, 1, 10000, strPrefix, strSufix, "", "", strBranchID, 0, 0)
                        If iRetSeq > 0 Then
                            strGetNextVal = .GetNextValue(UniqueId, strPurpose, strPrefix, strSufix, strBranchID)
                            dsGetNextVal = objTTDepr.FnXMLToDS(strGetNextVal)
                            If dsGetNextVal.Tables.Count > 0 Then
                                If dsGetNextVal.Tables(0).Rows.Count > 0 Then
                                    If Right(strOprn, 1) = "C" Then
                                        strSetCurrentVal = .SetNextValue(UniqueId, _
                                         dsGetNextVal.Tables(0).Rows(0).Item("Value"), strPurpose, dsGetNextVal.Tables(0).Rows(0).Item("ErrMsg"), strBranchID)
                                        If objTTDepr.FnXMLToDS(strSetCurrentVal).Tables(0).Rows(0).Item("Changed") = "1" Then
                                            strGetNextVal = .GetNextValue(UniqueId, strPurpose, strPrefix, strSufix, strBranchID)
                                            dsGetNextVal = objTTDepr.FnXMLToDS(strGetNextVal)
                                            If dsGetNextVal.Tables.Count > 0 Then
                                                If dsGetNextVal.Tables(0).Rows.Count > 0 Then
                                                    strSetCurrentVal = .SetNextValue(UniqueId, dsGetNextVal.Tables(0).Rows(0).Item("Value"), _
                                                     strPurpose, dsGetNextVal.Tables(0).Rows(0).Item("ErrMsg"), strBranchID)
                                                End If
                                            End If
                                            strAcctID = objTTDepr.FnXMLToDS(strSetCurrentVal).Tables(0).Rows(0).Item("Value")
                                        Else
                                            strAcctID = objTTDepr.FnXMLToDS(strGetNextVal).Tables(0).Rows(0).Item("Value")
                                        End If
                                    Else
                                        strAcctID = objTTDepr.FnXMLToDS(strGetNextVal).Tables(0).Rows(0).Item("Value")
                                    End If
                                End If
                            End If
                        End If
                    End If
                Else
                    iRetSeq = .InitializeSeqProperties(UniqueId, strPurpose, 1, 1, 10000, strPrefix, strSufix, "", "", strBranchID, 0, 0)
                    If iRetSeq > 0 Then
                        strGetNextVal = .GetNextValue(UniqueId, strPurpose, strPrefix, strSufix, strBranchID)
                        dsGetNextVal = objTTDepr.FnXMLToDS(strGetNextVal)
                        If dsGetNextVal.Tables.Count > 0 Then
                            If dsGetNextVal.Tables(0).Rows.Count > 0 Then
                                If Right(strOprn, 1) = "C" Then
                                    strSetCurrentVal = .SetNextValue(UniqueId, dsGetNextVal.Tables(0).Rows(0).Item("Value"), _
                                     strPurpose, dsGetNextVal.Tables(0).Rows(0).Item("ErrMsg"), strBranchID)
                                    If objTTDepr.FnXMLToDS(strSetCurrentVal).Tables(0).Rows(0).Item("Changed") = "1" Then
                                        strGetNextVal = .GetNextValue(UniqueId, strPurpose, strPrefix, strSufix, strBranchID)
                                        dsGetNextVal = objTTDepr.FnXMLToDS(strGetNextVal)
                                        If dsGetNextVal.Tables.Count > 0 Then
                                            If dsGetNextVal.Tables(0).Rows.Count > 0 Then
                                                strSetCurrentVal = .SetNextValue(UniqueId, dsGetNextVal.Tables(0).Rows(0).Item("Value"), _
                                                 strPurpose, dsGetNextVal.Tables(0).Rows(0).Item("ErrMsg"), strBranchID)
                                            End If
                                        End If
                                        strAcctID = objTTDepr.FnXMLToDS(strSetCurrentVal).Tables(0).Rows(0).Item("Value")
                                    Else
                                        strAcctID = objTTDepr.FnXMLToDS(strGetNextVal).Tables(0).Rows(0).Item("Value")
                                    End If
                                Else
                                    strAcctID = objTTDepr.FnXMLToDS(strGetNextVal).Tables(0).Rows(0).Item("Value")
                                End If
                            End If
                        End If
                    End If
                End If
            End With
            Return strAcctID

        Catch
            Throw
        End Try
    End Function
#End Region

#Region "Function View"
    ''' <summary>
    ''' V and M must pass objBL's key-field validation before FnFetchDetls runs, while G, U and H
    ''' skip validation and go to FnFetchHDU. Any other tag returns an empty array.
    ''' </summary>
    Private Function FnView(ByVal strUnqID As String, ByVal XMLStr As String) As String()
        Dim ReturnArr(2) As String
        Try
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            Select Case strOPRTN
                Case "V", "M"
                    objBL.ScrXmlSchema = XMLSchema
                    objBL.ScrXmlCaption = ScrCaptnSchema
                    ReturnArr = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                    If ReturnArr(0) = "-1" Then
                        ReturnArr = FnFetchDetls(strUnqID, XMLStr)

                    End If

                Case "G", "U", "H"

                    ReturnArr = FnFetchHDU(strUnqID, XMLStr)
            End Select
            Return ReturnArr
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Function Fetch Detls"

    ''' <summary>
    ''' Loads a saved record by its numeric IRBktID. For M, a pending copy in the unauthorized queue
    ''' is tried first, and the live table is read only when that lookup ends with "0". The result
    ''' is mapped to the success, P009, V017 or P019 responses.
    ''' </summary>
    Private Function FnFetchDetls(ByVal strUnqID As String, ByVal XMLstr As String) As String()
        Dim dsReturn As New DataSet
        Dim ReturnArr(2) As String
        Dim Slab As Integer
        Dim retStringArr1(2) As String
        Dim dtOmTab, dtDataFieldTable, dtTBLOMTASK, DtCtrlTab As DataTable
        Dim dr As DataRow
        Dim i As Integer
        Dim strApprove, strSndToEdit As String

        Try
            dtOmTab = New DataTable("ALM_tIRBktEnt")
            dtDataFieldTable = New DataTable("TBLCONTROLDEF")
            dtTBLOMTASK = New DataTable("TBLOMTASK")
            DtCtrlTab = New DataTable("TBLCONTROL")

            With objDAL
                objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                ' The ID is converted to Integer here, so a non-numeric IRBktID throws. For
                ' example, "12" becomes 12 and strScrMVal then holds "12".
                Slab = dsOM.Tables("ALM_tIRBktEnt").Rows(0).Item("IRBktID") 'read from filed for eg "Location"
                strScrMVal = Slab 'UI's keyfield value

                Dim dsGrp As New DataSet
                ' The control tables are copied out of the request so they survive when dsOM is
                ' rebuilt from the fetched row.
                dtDataFieldTable = dsOM.Tables("TBLCONTROLDEF").Copy()  ' RequestID control value as is in modify
                dtTBLOMTASK = dsOM.Tables("TBLOMTASK").Copy()
                DtCtrlTab = dsOM.Tables("TBLCONTROL").Copy()
                If strOPRTN = "M" Then
                    ReturnArr = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID"))
                    If ReturnArr(0) = "-1" Then
                        ' FnChkRtnDS loads the pending copy into dsOM; for M, its status is the
                        ' record-status lookup's own result.
                        ReturnArr = FnChkRtnDS(objTTDepr.FnXMLToDS(ReturnArr(1)), XMLstr, strOPRTN)

                    End If
                End If
                ' And binds tighter than Or, so this reads (M with status "0") or any tag other
                ' than M; "V" always fetches, and an M with a queue hit keeps the pending copy.
                If strOPRTN = "M" And ReturnArr(0) = "0" Or strOPRTN <> "M" Then
                    ' Fetches with flag "N" and the numeric ID, whereas FnFetchHDU passes "Y" and
                    ' the HDU key instead.
                    ReturnArr = objDAL.Fngetdata(strUnqID, "N", Slab, "")
                    ' Any status other than "0" counts as found, and dsOM is rebuilt as DataSet
                    ' DETAIL from the fetched first table plus the three copied control tables.
                    If ReturnArr(0) <> "0" Then
                        dsReturn = objTTDepr.FnXMLToDS(ReturnArr(1))
                        dtOmTab = dsReturn.Tables(0).Copy
                        dtOmTab.TableName = "ALM_tIRBktEnt"
                        dsOM = New DataSet
                        dsOM.Tables.Add(dtOmTab)
                        dsOM.Tables.Add(dtDataFieldTable)
                        dsOM.Tables.Add(dtTBLOMTASK)
                        dsOM.Tables.Add(DtCtrlTab)
                        dsOM.DataSetName = "DETAIL"
                        dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID")
                        ReturnArr(0) = "-1"

                        'Fetch and check if record is sent to edit
                        strApprove = "Y"
                        strSndToEdit = "N"
                        Dim dsSlabret As New DataSet
                        ' SendToEdit, LstModBy and LstModDt from the status row are copied into
                        ' ColnEntVar, so they reach the client through the response XML.
                        retStringArr1 = objDAL.Func_SAM_sSlabRecdStat(strUnqID, Slab)
                        If retStringArr1(0) <> "0" Then
                            dsSlabret = objTTDepr.FnXMLToDS(retStringArr1(1))
                            If dsSlabret.Tables.Count > 0 Then
                                If dsSlabret.Tables(0).Rows.Count > 0 Then
                                    objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsSlabret.Tables(0).Rows(0).Item("SendToEdit"))
                                    objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsSlabret.Tables(0).Rows(0).Item("LstModBy"))
                                    objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsSlabret.Tables(0).Rows(0).Item("LstModDt"))

                                End If
                            End If
                        End If
                    End If
                End If

                ' Runs on every path, including failed fetches, and updates ColnEntVar before the
                ' response is built.
                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID"), strApprove, strSndToEdit)

                ReturnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                If ReturnArr(0) = "-1" Then
                    retStringArr1(0) = "-1"
                    retStringArr1(1) = ReturnArr(1)
                ElseIf ReturnArr(0) = "6" Then
                    retStringArr1(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "VALIDATION", objTTDepr.FNReadResource("P009", strLang, "MSG"), "")
                    retStringArr1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Else
                    ' Other failures report V017 for M and P019 for the remaining tags.
                    If strOPRTN = "M" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validation", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "VALIDATION", objTTDepr.FNReadResource("P019", strLang, "MSG"), "")
                    End If
                    retStringArr1(0) = "0"
                    retStringArr1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
            End With
            Return retStringArr1
        Catch
            Throw
        Finally

        End Try
    End Function

#End Region

#Region "Function UnAuth DB upd"
    ''' <summary>
    ''' For MC, an entry that already exists for the menu and key is updated with ModBy and ModDt;
    ''' otherwise an entry is inserted. When _ParentMnuId is set and no parent entry exists yet, the
    ''' parent entry with _ParentXML is inserted first, and the record's own entry only if that
    ''' succeeds. Insert results other than "-1" become "0", while an update's status is returned as
    ''' is. Menu, key, description, user and date come from fields, so callers set strScrMVal and
    ''' strslabdet first.
    ''' </summary>
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()

        Dim ReturnArr(2), retstringarr(2) As String

        Try
            With objUnAuth
                ' The queue helper is initialized before any lookup or insert.
                .FuncInitComp()
                If Oprtn = "MC" Then
                    ReturnArr = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                    If ReturnArr(0) = "0" Then
                        If _ParentMnuId <> "" Then
                            ReturnArr = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                            If ReturnArr(0) = "0" Then
                                ReturnArr = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strslabdet, strUsrID, strLogDt, _ParentXML)
                                If ReturnArr(0) = "-1" Then
                                    ReturnArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strslabdet, strUsrID, strLogDt, Xmlstr)
                                    If ReturnArr(0) <> "-1" Then
                                        ReturnArr(0) = "0"
                                    End If
                                Else
                                    ' When the parent insert fails, the method stops with "0" and
                                    ' the child entry is not inserted.
                                    ReturnArr(0) = "0"
                                End If
                            Else
                                ReturnArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strslabdet, strUsrID, strLogDt, Xmlstr)
                                If ReturnArr(0) <> "-1" Then
                                    ReturnArr(0) = "0"
                                End If
                            End If
                        Else
                            ReturnArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strslabdet, strUsrID, strLogDt, Xmlstr)
                            If ReturnArr(0) <> "-1" Then
                                ReturnArr(0) = "0"
                            End If
                        End If
                    Else
                        ' Only this update uses ModBy and ModDt; inserts always take strUsrID and
                        ' strLogDt from the fields.
                        ReturnArr = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strslabdet, Xmlstr, ModBy, ModDt)
                    End If
                Else
                    If _ParentMnuId <> "" Then
                        ReturnArr = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                        If ReturnArr(0) = "0" Then
                            ReturnArr = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strslabdet, strUsrID, strLogDt, _ParentXML)
                            If ReturnArr(0) = "-1" Then
                                ReturnArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strslabdet, strUsrID, strLogDt, Xmlstr)
                                If ReturnArr(0) <> "-1" Then
                                    ReturnArr(0) = "0"
                                End If
                            Else
                                ReturnArr(0) = "0"
                            End If
                        Else
                            ReturnArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strslabdet, strUsrID, strLogDt, Xmlstr)
                            If ReturnArr(0) <> "-1" Then
                                ReturnArr(0) = "0"
                            End If
                        End If
                    Else
                        ' With no parent menu, for example NC with ParentMnuId "", a single insert
                        ' is the whole operation.
                        ReturnArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strslabdet, strUsrID, strLogDt, Xmlstr)
                        If ReturnArr(0) <> "-1" Then
                            ReturnArr(0) = "0"
                        End If
                    End If
                End If
            End With

            Return ReturnArr

        Catch
            Throw

        Finally

        End Try
    End Function
#End Region


#Region "Fetch HDU"
    ''' <summary>
    ''' Loads by HDU_PK_ID: G reads a draft, U an unauthorized-queue entry, and H the table row
    ''' through Fngetdata with flag "Y". An empty key returns status "0" with the request. Every
    ''' status other than "-1" then gets V017 and a response rebuilt from dsOM.
    ''' </summary>
    Private Function FnFetchHDU(ByVal strUnqID As String, ByVal XMLstr As String) As String()

        Dim dsReturn As DataSet
        Dim retStringArr1(2) As String
        Dim retstringarr(2) As String
        Dim dtOmTab, dtDataFieldTable, dtTBLOMTASK As DataTable
        Dim dr As DataRow
        Dim i As Integer

        Try
            dsReturn = New DataSet
            dtOmTab = New DataTable("ALM_tIRBktEnt")
            dtDataFieldTable = New DataTable("TBLCONTROLDEF")
            dtTBLOMTASK = New DataTable("TBLOMTASK")


            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            OprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            If strKeyID <> "" Then
                If strOPRTN = "G" Then
                    retStringArr1 = objDrafts.FnGetDraft(strUnqID, strKeyID)
                    If retStringArr1(0) = "-1" Then
                        retStringArr1 = FnChkRtnDS(objTTDepr.FnXMLToDS(retStringArr1(1)), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "U" Then
                    retStringArr1 = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                    If retStringArr1(0) = "-1" Then
                        retStringArr1 = FnChkRtnDS(objTTDepr.FnXMLToDS(retStringArr1(1)), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "H" Then
                    ' Only these two control tables are kept for H, so the rebuilt dsOM has no
                    ' TBLCONTROL, unlike in FnFetchDetls.
                    dtDataFieldTable = dsOM.Tables("TBLCONTROLDEF").Copy()  ' RequestID control value as is in modify
                    dtTBLOMTASK = dsOM.Tables("TBLOMTASK").Copy()

                    retStringArr1 = objDAL.Fngetdata(strUnqID, "Y", "", strKeyID)

                    If retStringArr1(0) = "-1" Then
                        dsReturn = objTTDepr.FnXMLToDS(retStringArr1(1))
                        dtOmTab = dsReturn.Tables(0).Copy
                        dtOmTab.TableName = "ALM_tIRBktEnt"
                        dsOM = New DataSet
                        dsOM.Tables.Add(dtOmTab)
                        dsOM.Tables.Add(dtDataFieldTable)
                        dsOM.Tables.Add(dtTBLOMTASK)
                        dsOM.DataSetName = "DETAIL"
                        If retStringArr1(0) = "-1" Then
                            Dim dsGrp As New DataSet
                            ' The record-status values are copied into ColnEntVar the same way as
                            ' in FnFetchDetls, keyed by the fetched row's IRBktID.
                            retstringarr = objDAL.Func_SAM_sSlabRecdStat(strUnqID, dsOM.Tables("ALM_tIRBktEnt").Rows(0).Item("IRBktID"))
                            If retstringarr(0) <> "0" Then
                                dsGrp = objTTDepr.FnXMLToDS(retstringarr(1))
                                If dsGrp.Tables.Count > 0 Then
                                    If dsGrp.Tables(0).Rows.Count > 0 Then
                                        objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsGrp.Tables(0).Rows(0).Item("SendToEdit"))
                                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsGrp.Tables(0).Rows(0).Item("LstModBy"))
                                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsGrp.Tables(0).Rows(0).Item("LstModDt"))
                                    End If
                                End If
                            End If
                            ' The Approve and SendToEdit arguments are fixed at "N" for this path.
                            objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, OprBrID, "N", "N")
                            retStringArr1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    End If
                End If
            Else
                ' With no key there is nothing to look up; slot 1 is replaced below, once V017 has
                ' been appended.
                retStringArr1(0) = "0"
                retStringArr1(1) = XMLstr
            End If

            If retStringArr1(0) <> "-1" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validation", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                retStringArr1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return retStringArr1
        Catch
            Throw
        End Try
    End Function
#End Region

#Region "Comn Function To assign the xml to make control value"
    ''' <summary>
    ''' The first cell of DS holds the XML of a stored dataset, such as a draft or a queue entry.
    ''' That dataset replaces dsOM, and the caller's HDU key and branch are written back into it.
    ''' For U and M, the record-status lookup also runs, and its status becomes the returned status.
    ''' For example, G returns "-1" without that lookup. An empty outer DS leaves slot 0 as Nothing.
    ''' </summary>
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        Dim i As Integer
        Dim retArry(2) As String
        Dim dsEnt As DataSet
        Try
            dsEnt = New DataSet
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            OprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            ' Read before dsOM is replaced, so the stored copy's own HDU key cannot overwrite the
            ' caller's.
            Dim DraftId As String = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    Dim DraftData As String = DS.Tables(0).Rows(0)(0).ToString
                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(DraftData)
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            dsOM = New DataSet
                            dsOM = DS.Copy()
                            dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = DraftId
                            dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = OprBrID
                            retArry(0) = "-1"
                            If Oprtn = "U" Or Oprtn = "M" Then
                                Dim dsSlabret As New DataSet
                                ' Assigning the whole array puts the status lookup's result into
                                ' slot 0, and slot 1 is rebuilt below.
                                retArry = objDAL.Func_SAM_sSlabRecdStat(strUnqID, dsOM.Tables("ALM_tIRBktEnt").Rows(0).Item("IRBktID"))
                                If retArry(0) <> "0" Then
                                    dsSlabret = objTTDepr.FnXMLToDS(retArry(1))
                                    If dsSlabret.Tables.Count > 0 Then
                                        If dsSlabret.Tables(0).Rows.Count > 0 Then
                                            objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsSlabret.Tables(0).Rows(0).Item("SendToEdit"))
                                            objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsSlabret.Tables(0).Rows(0).Item("LstModBy"))
                                            objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsSlabret.Tables(0).Rows(0).Item("LstModDt"))
                                        End If
                                    End If
                                End If
                                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, OprBrID, "N", "N")
                            End If
                        Else
                            retArry(0) = "0"
                        End If
                    Else
                        retArry(0) = "0"
                    End If

                End If

            End If
            ' Slot 1 is always the rebuilt context with dsOM, whether or not the stored dataset
            ' loaded.
            retArry(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return retArry
        Catch
            Throw
        End Try
    End Function
#End Region

#Region "Function Slab details"
    ''' <summary>
    ''' Returns the lower and upper percentages from row 0 of the first table as "lower - upper
    ''' Percent"; for example, 2 and 5 give "2 - 5 Percent". A DBNull in either column throws
    ''' InvalidCastException during the string assignment.
    ''' </summary>
    Private Function FnSlabDetails(ByVal dsslab As DataSet) As String
        Dim result As String
        Try
            Dim slab1, slab2, slab3, slab4, slab5, slab6, per1, per2 As String
            per1 = dsslab.Tables(0).Rows(0).Item("LowerLmtPerc")
            per2 = dsslab.Tables(0).Rows(0).Item("UpperLmtPerc")

            Return per1 & " - " & per2 & " Percent"
        Catch
            Throw
        End Try
    End Function

#End Region

End Class

End Namespace
