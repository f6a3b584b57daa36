' Handles the time bucket entry screen on the server. Each public method parses an XML message
' into the shared dataset dsOM and the entity collection ColnEntVar, then branches on the
' operation tag evOprtnTag. It returns a string array whose slot 0 is a status code ("-1" leads to
' commit and success, "0" to rollback and failure) and whose slot 1 is the rebuilt XML with any
' appended messages. Reads run FnFetchFrmDB → FnView → FnFetchDetls or FnFetchHDU. Saves run
' FnSetToDB → FnConfirm → FnSetDetl, FnApprove or FnReject, or go to FnSetDraft; deletes go
' through FnDeleteFrmDB. Request state sits in class fields that each public call refills, so the
' private helpers depend on their entry point having run first.
Option Strict Off
Imports TTDataAccess.FRW.TTDataAccess
Imports System.Data
Imports System.Data.SqlClient
Imports WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
Imports WELNONOFRW.FRW.CBS_Config.CBS_Config
Imports WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
Imports WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
Imports WELNONOFRW.FRW.TTDeveloper.StrManip
Imports WELNONOFRW.FRW.TTDraft.DAL_Draft
Imports DAL_ALM
Namespace ALM.OM
''' <summary>
''' Holds one request's state across a public entry point and the private helpers it calls; the
''' helpers read the operation, user, menu, language and connection key from the fields below rather
''' than from parameters.
''' </summary>
Public Class OM_TimeBucketEnt

#Region "Class Level Variables"

#Region "ByVal Vars"
    ''' <summary>
    ''' Working dataset for the request; FuncGetXMLString refills it from the XML at the start of
    ''' nearly every method, and the read paths replace it wholesale with the dataset that is sent
    ''' back.
    ''' </summary>
    Dim dsOM As DataSet
    ''' <summary>
    ''' Entity variables such as evScrId, evUsrId and evOprtnTag parsed from the message; read
    ''' through FnRtnEntColValue and changed with FnChngEntColValues before the XML is rebuilt.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Dim strLang As String
    ''' <summary>
    ''' "Y" only while a transaction begun by this class is open; the Catch blocks roll back only
    ''' when it is "Y", so each commit or rollback sets it back to "N".
    ''' </summary>
    Dim strTxnFlg As String = "N"
    ''' <summary>
    ''' strScrMVal carries the TimeBktID used as the record key by the unauthorized and draft calls;
    ''' strConn is the connection string from CBS_Config; strKeyID is the HDU_PK_ID read from
    ''' TBLCONTROLDEF.
    ''' </summary>
    Dim strKeyID, strScrMVal, strConn As String
#End Region

#Region "Error Messages"
    ''' <summary>
    ''' Accumulated message text; each FuncAppendMessage call adds to it and FuncSetXMLString writes
    ''' it into the reply, so messages from earlier steps of the same request are carried along.
    ''' </summary>
    Dim StrErrMsg As String

#End Region

#Region "Xml variables"

    ''' <summary>
    ''' Schema handed to every FuncGetXMLString call and copied to the business-layer object before
    ''' validation.
    ''' </summary>
    Dim XMLSchema As String
    ''' <summary>
    ''' Caption schema; FnSetDetl reads the TimeBktID caption from it to word the changed-ID
    ''' message.
    ''' </summary>
    Dim ScrCaptnSchema As String
    Dim strScrID As String
    Dim strUsrID As String
    ''' <summary>
    ''' OprBrID is refilled from evBrID by the HDU and stored-dataset paths; strOprBrID is the
    ''' branch passed to the draft insert.
    ''' </summary>
    Dim OprBrID, strOprBrID As String
    ''' <summary>
    ''' The operation tag; every Select Case and If on the operation reads this field, so the public
    ''' entry point must set it before any private helper runs.
    ''' </summary>
    Dim strOPRTN As String
    Dim strMnuID As String
    Dim strLogDt As String
    ''' <summary>
    ''' Built by joining menu, user and date-time; every objTxn call names its connection by this
    ''' key, so the open, transaction and close calls of one request must build the same string.
    ''' </summary>
    Dim strUnqID As String     ' to create conn
    Dim strTName As String
#End Region

#Region "Table Variables"

    Dim strslabID As String
    Dim strDatetime As String
    Dim strLyears As String
    Dim strLMon As String
    Dim strLDay As String
    Dim strUYears As String
    Dim strUmon As String
    Dim strUday As String
    Dim strLAmt As String
    Dim strUAmt As String
    ''' <summary>
    ''' Copy of the record taken in FnSetDetl before the creator fields are added (and, for "MC",
    ''' before the flag fields); FnSetUnAuthorize serializes this copy into the unauthorized store.
    ''' </summary>
    Dim dsUna As New DataSet
    Dim strLper As String
    Dim strUper As String
    ''' <summary>
    ''' Description text built by FnSlabDetails; written into the record's Description column and
    ''' passed to the unauthorized and draft stores.
    ''' </summary>
    Dim strslabdet As String


#End Region

#Region "ParentChild Varibales"

    ''' <summary>
    ''' Set by a caller; when _ParentMnuId is not blank, FnSetUnAuthorize also queues _ParentXML
    ''' under the parent menu alongside this record.
    ''' </summary>
    Dim _ParentMnuId As String
    Dim _ParentScrId As String
    Dim _ParentXML As String

#End Region

#Region "object"
    Dim objAdds As New DAL_Address
    Dim objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objDALBSy As New WELNONO.DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' Business-layer validator; its schema and caption properties are copied from this class
    ''' before FnRecordValdtion or FnKeyFiledValdtion is called.
    ''' </summary>
    Dim objBL As New WELNONO.ALM.BL.BL_TimeBucketEnt
    Dim objDAL As New WELNONO.ALM.DAL.DAL_TimeBucketEnt
    ''' <summary>
    ''' Connection and transaction manager; every call passes strUnqID to name the connection it
    ''' acts on.
    ''' </summary>
    Dim objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    ''' <summary>
    ''' Sequence generator behind FnGenID, FnSetID and FuncAcctID.
    ''' </summary>
    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    ''' <summary>
    ''' Unauthorized store; its calls identify an entry by menu, TimeBktID and branch, or by
    ''' HDU_PK_ID.
    ''' </summary>
    Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objDrafts As New WELNONOFRW.FRW.TTDraft.DAL_Draft

#End Region

#End Region


#Region "Public Properties "

    ''' <summary>
    ''' Must be set before any public method runs, since each one parses the incoming XML against
    ''' it.
    ''' </summary>
    Public Property ScrXmlSchema() As String

        Get
            Return XMLSchema
        End Get
        Set(ByVal value As String)
            XMLSchema = value
        End Set
    End Property

    Public Property ScrXmlCaption() As String

        Get
            Return ScrCaptnSchema
        End Get
        Set(ByVal value As String)
            ScrCaptnSchema = value
        End Set
    End Property

    Public Property ParentScrId() As String

        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property
    Public Property ParentMnuId() As String

        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property
    Public Property ParentXML() As String

        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property


#End Region

#Region " Try And Catch"


    ''' <summary>
    ''' Read entry point. It parses the message, loads the identity fields and opens a connection.
    ''' For "N" it takes a fresh TimeBktID from the "TIMEBKT" sequence and returns the message with
    ''' that ID filled in. For "V", "U", "M", "H" and "G" it delegates to FnView.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Dim strFvals(2) As String
        Try
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")

            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            ' Read before the switch so FnView's helpers have the record key; for "N" it is
            ' whatever the screen sent and is replaced below.
            strScrMVal = dsOM.Tables("ALM_tTimeBktEnt").Rows(0)("TimeBktID")
            ' Menu, user, then date-time; FnConfirm, FnSetDraft and FnApprove rebuild the key in
            ' this same order.
            strUnqID = strMnuID & strUsrID & strLogDt
            strConn = objBConfg.GetCnStr()
            ' Opened before the switch because both the sequence call and FnView's lookups run on
            ' this connection.
            objTxn.FuncCreateConnection(strUnqID, strConn)
            Select Case strOPRTN
                Case "N"
                    ' Fetched with GetNextValue here; on save FnSetDetl passes the ID back through
                    ' SetNextValue, which may hand out a different value, so the number shown now
                    ' is not final.
                    strslabID = FnGenID(strUnqID, "TIMEBKT")
                    dsOM.Tables("ALM_tTimeBktEnt").Rows(0)("TimeBktID") = strslabID
                    strFvals(0) = "-1"
                    strFvals(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Case "V", "U", "M", "H", "G"
                    ' Any other tag falls through and returns an array whose slots are Nothing.
                    strFvals = FnView(strUnqID, XMLStr)
            End Select
            Return strFvals
        Catch ex As Exception
            Throw
        Finally
            ' In Finally, so the connection is released on both a return and an exception.
            objTxn.FuncCloseConnection(strUnqID)

        End Try
    End Function

    ''' <summary>
    ''' Save entry point. It only parses the message and loads the identity fields, and opens no
    ''' connection itself, because FnConfirm and FnSetDraft each open and close their own. "NC",
    ''' "MC", "GC", "A" and "R" go to FnConfirm, and "NF" and "GF" go to FnSetDraft. Any other tag
    ''' returns an array with empty slots.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strFvals(2) As String

            ' FnConfirm and FnSetDraft rely on the fields filled below and on the ColnEntVar and
            ' dsOM produced by this parse.
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            Select Case strOPRTN
                Case "NC", "MC", "A", "GC", "R"
                    strFvals = FnConfirm(XMLStr, AllowOverride)
                Case "NF", "GF"
                    strFvals = FnSetDraft(XMLStr)
            End Select

            Return strFvals
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Delete entry point for tag "D". It opens a connection and transaction, then proceeds only
    ''' when FnAcctEntApprvdChk returns "-1" or, failing that, FnAcctEntSendToEditChk does. On
    ''' either pass it removes unauthorized entries for the TimeBktID and then calls FnUPDSlabInfo
    ''' with the current XML. The transaction commits only when the final code is "-1".
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim strFvals(2) As String

        Try
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            ' Here strLogDt comes from evLogDt, while the connection key below uses evDateTime;
            ' the other entry points take strLogDt from evDateTime.
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strDatetime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strTName = "ALM_tTimeBktEnt"
            strUnqID = strUsrID & strMnuID & strDatetime
            strConn = objBConfg.GetCnStr()
            objTxn.FuncCreateConnection(strUnqID, strConn)
            ' One ReadCommitted transaction spans the checks, the unauthorized delete and the
            ' update, so they commit or roll back together.
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
            objBL.ScrXmlCaption = ScrCaptnSchema
            objBL.ScrXmlSchema = XMLSchema
            strScrMVal = dsOM.Tables(strTName).Rows(0)("TimeBktID")
            Select Case strOPRTN
                Case "D"
                    ' Checked by TimeBktID and Purpose from the first row of the request's entity
                    ' table.
                    strFvals(0) = objDAL.FnAcctEntApprvdChk(strUnqID, dsOM.Tables(strTName).Rows(0)("TimeBktID"), dsOM.Tables(strTName).Rows(0)("Purpose"))
                    If strFvals(0) = "-1" Then
                        ' The deletion and the following update run under the same connection key,
                        ' so a failed update rolls back the removal of unauthorized entries too.
                        strFvals = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                        If strFvals(0) = "-1" Then
                            strFvals = objDAL.FnUPDSlabInfo(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg), AllowOverride)
                            If strFvals(0) = "-1" Then
                                ' P002 goes into the reply only when the update returns "-1".
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                strFvals(1) = StrErrMsg
                            Else
                                StrErrMsg = strFvals(1)
                                ' A failed update is normalized to "0" with its message kept, so
                                ' the test below rolls back.
                                strFvals(0) = "0"
                            End If
                        End If
                    Else
                        strFvals(0) = objDAL.FnAcctEntSendToEditChk(strUnqID, dsOM.Tables(strTName).Rows(0)("TimeBktID"), dsOM.Tables(strTName).Rows(0)("Purpose"))
                        If strFvals(0) = "-1" Then
                            strFvals = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                            If strFvals(0) = "-1" Then
                                strFvals = objDAL.FnUPDSlabInfo(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg), AllowOverride)
                                If strFvals(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                Else
                                    StrErrMsg = strFvals(1)
                                    strFvals(0) = "0"
                                End If
                            End If
                        Else
                            ' V099 is added when neither check returns "-1"; slot 0 keeps that
                            ' check's code, so the transaction is rolled back.
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objTTDepr.FNReadResource("V099", strLang, "MSG"), "")
                        End If
                    End If
                    If strFvals(0) = "-1" Then
                        objTxn.FuncCommitTransaction(strUnqID)
                    Else
                        objTxn.FuncRollbackTransaction(strUnqID)
                    End If
            End Select
            ' Rebuilt for every tag so the reply always carries the accumulated messages; for tags
            ' other than "D" the dataset goes back as parsed.
            strFvals(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strFvals
        Catch ex As Exception
            ' Rolled back before rethrowing; Finally then closes the connection.
            objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function


    ''' <summary>
    ''' Parses the message and returns it re-serialized with "-1"; the dataset is not changed in
    ''' between.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim dsControl As New DataSet
            Dim strFvals(2) As String

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strFvals(0) = "-1"
            strFvals(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strFvals
        Catch ex As Exception
            Throw
        End Try
    End Function


#End Region

#Region "Public Functions"
    ''' <summary>
    ''' Page-load entry point: parses into a new dataset, stamps the user's branch from evBrID into
    ''' TBLCONTROL.OprBrID and returns the message with "-1". TBLCONTROL must have a first row or
    ''' the assignment throws.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Try
            Dim strFvals(2) As String

            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            ' dsOM was replaced with a new DataSet before parsing, so no tables from an earlier
            ' call on this instance remain.
            dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")

            strFvals(0) = "-1"
            strFvals(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strFvals
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Returns list items for the given purpose as dataset XML rather than as a status array. The
    ''' connection key is built from the message, but no connection is opened here; the lookup
    ''' itself is done by objDALBSy.FnRtnListItem with two empty collections.
    ''' </summary>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal XMLStr As String) As String

        Try
            dsOM = New DataSet
            Dim ilist1 As New Collection
            Dim ilist As New Collection
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strUnqID = strMnuID & strUsrID & strLogDt
            Select Case purpose

                Case "SLAB"
            End Select

            ' FuncInitComp is called before every lookup.
            objDALBSy.FuncInitComp()
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, ilist, ilist1)

            Return objTTDepr.FnDSToXML(dsOM)
        Catch ex As Exception
            Throw
        End Try
    End Function


#End Region

#Region "Private Functions called by the public"

    ''' <summary>
    ''' Runs the save, approve and reject tags on one connection that it opens and closes itself.
    ''' For "NC", "MC" and "GC" the business layer validates the request first, and FnSetDetl runs
    ''' unless validation returns "0". "A" and "R" go to FnApprove and FnReject. The key is rebuilt
    ''' from the fields FnSetToDB filled, so the helpers' transactions land on this connection.
    ''' </summary>
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()

        Try
            Dim strFvals(2) As String
            strConn = objBConfg.GetCnStr()
            strUnqID = strMnuID & strUsrID & strLogDt

            objTxn.FuncCreateConnection(strUnqID, strConn)
            If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Then
                objBL.ScrXmlSchema = XMLSchema
                ' ScrXmlCaption is read through the property, which returns the same
                ' ScrCaptnSchema field.
                objBL.ScrXmlCaption = ScrXmlCaption
                strFvals = objBL.FnRecordValdtion(strUnqID, XMLStr)
                ' Validation "0" stops the save, and the validation's own array is returned as the
                ' reply.
                If strFvals(0) <> "0" Then
                    strFvals = FnSetDetl(strUnqID, XMLStr, AllowOverride)
                End If
            ElseIf strOPRTN = "A" Then
                strFvals = FnApprove(strUnqID, XMLStr, AllowOverride)
            ElseIf strOPRTN = "R" Then
                strFvals = FnReject(strUnqID, XMLStr, AllowOverride)
            End If

            Return strFvals
        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function
    ''' <summary>
    ''' Writes a new or modified record. For "NC" and "GC" it fills flag fields on a copy (dsTmp),
    ''' reconciles the TimeBktID with the sequence and inserts the copy; "GC" also deletes its
    ''' draft. For "MC" it sets modification fields and updates. If the approval check then returns
    ''' "-1", the change is also queued in the unauthorized store. All writes after BeginTransaction
    ''' commit or roll back together, and the reply is built from dsOM, not dsTmp.
    ''' </summary>
    Private Function FnSetDetl(ByVal strUnqID As String, ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()

        Try

            Dim dsTmp, dsDup As New DataSet
            Dim strFvalsa(2) As String
            Dim strFvals(2), strFvalsMsg(2) As String
            Dim strMsg As String

            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")

            ' Reparsed from the raw XML so dsOM reflects the request and not a dataset an earlier
            ' step left behind.
            strScrMVal = dsOM.Tables("ALM_tTimeBktEnt").Rows(0)("TimeBktID")
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strslabdet = ""
            ' The audit and flag columns go only on this copy, so dsOM, which is returned to the
            ' screen, keeps just what was sent.
            dsTmp = dsOM.Copy
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                ' FnChkApprv picks the path: "0" writes the record already approved, marked
                ' "Auto"; any other value writes it with APPROVE "N" and SENDTOEDIT "Y".
                strFvalsa = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If strFvalsa(0) = "0" Then
                    FnAssignToDS(dsTmp, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsTmp, "LSTAPPRVDDT", strLogDt)
                    FnAssignToDS(dsTmp, "APPROVE", "Y")
                    FnAssignToDS(dsTmp, "REJECT", "N")
                    FnAssignToDS(dsTmp, "SENDTOEDIT", "N")
                    strslabdet = FnSlabDetails(dsTmp)
                    dsTmp.Tables("ALM_tTimeBktEnt").Rows(0)("Description") = strslabdet
                    ' dsUna is copied before CRTDBY and CRTDDT are added, so the queued copy has
                    ' the flags and description but not the creator fields.
                    dsUna = dsTmp.Copy()

                Else

                    ' Blank values only create the columns, because FnAssignToDS skips writing
                    ' blank values into the rows.
                    FnAssignToDS(dsTmp, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsTmp, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsTmp, "APPROVE", "N")
                    FnAssignToDS(dsTmp, "REJECT", "")
                    FnAssignToDS(dsTmp, "SENDTOEDIT", "Y")
                    strslabdet = FnSlabDetails(dsTmp)

                    dsTmp.Tables("ALM_tTimeBktEnt").Rows(0)("Description") = strslabdet

                    dsUna = dsTmp.Copy()

                End If


                ' Added after dsUna was copied, so only the inserted record carries the creator.
                FnAssignToDS(dsTmp, "CRTDBY", strUsrID)
                FnAssignToDS(dsTmp, "CRTDDT", strLogDt)
                ' The transaction starts only after the datasets are prepared, so a failure while
                ' preparing leaves nothing to roll back; strTxnFlg tells the Catch block that a
                ' rollback is now needed.
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"

                'Slab ID
                strslabID = dsOM.Tables("ALM_tTimeBktEnt").Rows(0)("TimeBktID")
                ' FnSetID returns the sequence's value when it reports a change and the screen's
                ' ID otherwise. Example: the screen sends "105", the sequence reports Changed "1"
                ' with Value "107", so the record is saved as "107" and P010 tells the user.
                strslabID = FnSetID(strUnqID, strslabID, "TIMEBKT")
                If dsOM.Tables("ALM_tTimeBktEnt").Rows(0)("TimeBktID") <> strslabID Then

                    dsOM.Tables("ALM_tTimeBktEnt").Rows(0)("TimeBktID") = strslabID
                    strMsg = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrCaptnSchema, "ALM_tTimeBktEnt", "TimeBktID")
                    ' The caption is passed twice, joined by "|", as the parameters for the P010
                    ' text; the new ID is added after a colon.
                    strMsg = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strMsg & "|" & strMsg, objTTDepr.FNReadResource("P010", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", strMsg & " : " & strslabID, "")

                End If
                ' dsTmp and the queued dsUna were copied before the ID was corrected, so they must
                ' be updated separately from dsOM.
                dsTmp.Tables("ALM_tTimeBktEnt").Rows(0)("TimeBktID") = strslabID
                dsUna.Tables("ALM_tTimeBktEnt").Rows(0)("TimeBktID") = strslabID

                ' strScrMVal must carry the final ID, because FnSetUnAuthorize queues the record
                ' under it.
                strScrMVal = dsOM.Tables("ALM_tTimeBktEnt").Rows(0)("TimeBktID")
                ' The insert receives dsTmp with the flags, description, creator and final ID.
                strFvals = objDAL.FnInsSlabInfo(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsTmp, StrErrMsg), AllowOverride)
                StrErrMsg = strFvals(1)
                If strOPRTN = "GC" And strFvals(0) = "-1" Then
                    ' The draft is deleted by HDU_PK_ID in the same transaction, so it is kept if
                    ' the insert is rolled back.
                    strFvals = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                    ' A failed draft delete leaves "0" in slot 0, which adds P027 and rolls back
                    ' the insert below.
                    If strFvals(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Error", objTTDepr.FNReadResource("P027", strLang, "MSG"), "")
                    Else
                        strFvals(1) = StrErrMsg
                    End If
                End If
            ElseIf strOPRTN = "MC" Then
                ' The description and dsUna are taken first, so the queued copy has the user's
                ' edits without the APPROVE, SENDTOEDIT, REJECT and LSTMOD fields set here.
                strslabdet = ""
                strslabdet = FnSlabDetails(dsTmp)

                dsTmp.Tables("ALM_tTimeBktEnt").Rows(0)("Description") = strslabdet
                dsUna = dsTmp.Copy()


                strFvalsa = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                ' "0" writes the change approved at once; otherwise it is written with SENDTOEDIT
                ' "Y", and APPROVE is not touched.
                If strFvalsa(0) = "0" Then
                    FnAssignToDS(dsTmp, "APPROVE", "Y")
                    FnAssignToDS(dsTmp, "SENDTOEDIT", "N")
                    FnAssignToDS(dsTmp, "REJECT", "N")
                    FnAssignToDS(dsTmp, "LSTMODDT", strLogDt)
                    FnAssignToDS(dsTmp, "LSTMODBY", strUsrID)
                Else

                    FnAssignToDS(dsTmp, "SENDTOEDIT", "Y")
                    FnAssignToDS(dsTmp, "REJECT", "N")
                    FnAssignToDS(dsTmp, "LSTMODDT", strLogDt)
                    FnAssignToDS(dsTmp, "LSTMODBY", strUsrID)
                End If

                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"

                strFvals = objDAL.FnUPDSlabInfo(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsTmp, StrErrMsg), AllowOverride)

                If strFvals(0) = "-1" Then
                    StrErrMsg = strFvals(1)
                End If
            End If

            ' The approval check is repeated after the write: "-1" queues dsUna through
            ' FnSetUnAuthorize, and any other answer is forced to "-1" so the write commits.
            If strFvals(0) = "-1" Then

                strFvals = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If strFvals(0) = "-1" Then
                    ' The queued XML is dsUna, not the request, under the branch from evBrID; if
                    ' queuing fails, E002 is added and the record write rolls back with it.
                    strFvals = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsUna), strUnqID, strOPRTN, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID"), strLogDt, strUsrID)
                    If strFvals(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                    End If
                Else
                    strFvals(0) = "-1"

                End If

            End If
            ' One decision covers the whole save: "-1" commits the record write, the draft delete
            ' and the queue entry together; anything else rolls them all back.
            If strFvals(0) = "-1" Then

                objTxn.FuncCommitTransaction(strUnqID)
                strTxnFlg = "N"
                strFvalsMsg(0) = "-1"
                strFvalsMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                strTxnFlg = "N"
                strFvalsMsg(0) = "0"
                strFvalsMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            End If
            Return strFvalsMsg
        Catch ex As Exception
            ' Rolls back only when a transaction was begun; failures before BeginTransaction just
            ' rethrow.
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        Finally

        End Try

    End Function
    ''' <summary>
    ''' Approves a queued change, with the path chosen by the code from objUnAuth.FnApprove. On "1"
    ''' the stored XML is unpacked and the unauthorized row's extra columns are added. The flags are
    ''' then set to approved and the master is updated, and only after that is the unauthorized
    ''' entry deleted. Codes "2" to "5" map to messages, and only "2" counts as success; one
    ''' transaction commits only on "-1".
    ''' </summary>
    Private Function FnApprove(ByVal strUnqID As String, ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()

        Dim ubCount As Integer
        Dim dsTmp, UnauthDs, dsUAuth As New DataSet
        Dim strFvals(2) As String
        Dim strFvalsmsg(2) As String
        Dim strErrorID As String
        Try

            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' Rebuilt in the same order as in FnConfirm so the transaction is begun on the
            ' connection FnConfirm opened.
            strUnqID = strMnuID & strUsrID & strLogDt
            strScrMVal = dsOM.Tables("ALM_tTimeBktEnt").Rows(0)("TimeBktID")

            With objUnAuth
                ' Begun on the connection FnConfirm opened, which FnConfirm also closes.
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                ''User have rights to approve
                strFvals = .FnApprove(strUnqID, strMnuID, strScrMVal, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID"), strUsrID, strLogDt)
                ' "1" means the queued change is applied; every other code is handled in the Else
                ' branch.
                If strFvals(0) = "1" Then

                    ''Get the Diff from Unauth change that s approved
                    UnauthDs = objTTDepr.FnXMLToDS(strFvals(1), "")
                    ' The first cell of the unauthorized row holds the queued dataset as XML; it
                    ' becomes both the reply (dsOM) and the copy that is written (dsTmp).
                    dsUAuth = objTTDepr.FnXMLToDS(UnauthDs.Tables(0).Rows(0)(0), "")
                    dsOM = dsUAuth.Copy()
                    dsTmp = dsUAuth.Copy()
                    ' Starts at 1 to skip the XML cell; each further column of the unauthorized
                    ' row is added to dsTmp as a string column holding that row's value. Example:
                    ' a row with columns payload, X and Y adds X and Y.
                    For ubCount = 1 To UnauthDs.Tables(0).Columns.Count - 1
                        FnAssignToDS(dsTmp, UnauthDs.Tables(0).Columns(ubCount).ToString, UnauthDs.Tables(0).Rows(0)(ubCount))
                    Next
                    ' The queued copy may already contain the flag columns, and adding an existing
                    ' column throws, so the existing cells are overwritten instead.
                    If dsTmp.Tables(0).Columns.Contains("Approve") = False Then
                        FnAssignToDS(dsTmp, "APPROVE", "Y")
                        FnAssignToDS(dsTmp, "SENDTOEDIT", "N")
                    Else
                        dsTmp.Tables(0).Rows(0)("Approve") = "Y"
                        dsTmp.Tables(0).Rows(0)("SENDTOEDIT") = "N"
                    End If
                    FnAssignToDS(dsTmp, "REJECT", "N")
                    ' The master update uses dsTmp; dsOM stays as the unpacked dataset for the
                    ' reply.
                    strFvals = objDAL.FnUPDSlabInfo(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsTmp, StrErrMsg), AllowOverride)
                    If strFvals(0) = "-1" Then
                        ''Delete only the record from unAuth table if master table is updated
                        If strFvals(0) = "-1" Then
                            ' The entry is deleted only after the master update; if the delete
                            ' fails, Err014 is set and the master update rolls back with it.
                            strFvals = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID"))
                            If strFvals(0) = "-1" Then
                                strErrorID = "P003"
                            Else
                                strErrorID = "Err014"
                            End If
                        Else
                            strErrorID = "Err014"
                        End If
                    Else
                        strErrorID = "Err014"
                    End If
                Else
                    ' "2" yields P014 and is turned into "-1" so it commits; "3", "4" and "5" roll
                    ' back with P007, V040 and P008.
                    If strFvals(0) = "2" Then
                        strErrorID = "P014"
                        strFvals(0) = "-1"
                    ElseIf strFvals(0) = "3" Then
                        strErrorID = "P007"
                    ElseIf strFvals(0) = "4" Then
                        strErrorID = "V040"
                    ElseIf strFvals(0) = "5" Then
                        strErrorID = "P008"
                    End If
                End If
            End With
            ' Appended once for every path, using the code chosen above.
            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strErrorID, "PROCESS", objTTDepr.FNReadResource(strErrorID, strLang, "MSG"), "")
            If strFvals(0) = "-1" Then
                strFvalsmsg(0) = "-1"
                objTxn.FuncCommitTransaction(strUnqID)
                strTxnFlg = "N"
            Else
                strFvalsmsg(0) = "0"
                objTxn.FuncRollbackTransaction(strUnqID)
                strTxnFlg = "N"
            End If
            ' After a successful "1", dsOM holds the unpacked queued dataset, so that is what the
            ' screen receives.
            strFvalsmsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strFvalsmsg
        Catch ex As Exception
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds ItmName as a string column to the first table of DSet and, when ItmVal is not blank,
    ''' writes it into every row; with a blank value the column is only created. The column must not
    ''' exist yet, since DataColumnCollection.Add throws on a duplicate name. No return type is
    ''' declared, and callers ignore the result.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            For Count As Integer = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(Count)(ItmName) = ItmVal
                End If
            Next


        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Rejects a queued change. objUnAuth.FnReject runs first, and unless it returns "0", a copy of
    ''' the request is marked REJECT "Y" with modifier and date and written with FnUPDSlabInfo. "-1"
    ''' commits with P004; anything else rolls back with Err006.
    ''' </summary>
    Private Function FnReject(ByVal strUnqID As String, ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()


        Dim strFvals(2) As String
        Dim DSTmp As New DataSet
        Try
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrMVal = dsOM.Tables("ALM_tTimeBktEnt").Rows(0)("TimeBktID")

            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = "Y"
            ' The rejection in the unauthorized store happens first; the master update depends on
            ' its code not being "0".
            strFvals = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID"))
            If strFvals(0) <> "0" Then
                DSTmp = dsOM.Copy()
                FnAssignToDS(DSTmp, "REJECT", "Y")
                FnAssignToDS(DSTmp, "LSTMODDT", strLogDt)
                FnAssignToDS(DSTmp, "LSTMODBY", strUsrID)
                strFvals = objDAL.FnUPDSlabInfo(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, DSTmp, StrErrMsg), AllowOverride)
            End If

            ' The code here is from objUnAuth.FnReject when it returned "0", and from the update
            ' otherwise.
            If strFvals(0) = "-1" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTTDepr.FNReadResource("P004", strLang, "MSG"), "")
                objTxn.FuncCommitTransaction(strUnqID)
                strTxnFlg = "N"
            Else
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err006", "Error", objTTDepr.FNReadResource("Err006", strLang, "MSG"), "")
                objTxn.FuncRollbackTransaction(strUnqID)
                strTxnFlg = "N"
            End If
            ' Built from dsOM, so the REJECT and LSTMOD columns added to the copy are not sent
            ' back.
            strFvals(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strFvals
        Catch ex As Exception
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Saves the screen as a draft. The whole parsed dataset becomes the draft body and is stored
    ''' with an empty description. A blank HDU_PK_ID inserts a new draft; otherwise the draft with
    ''' that key is updated. It opens, commits or rolls back, and closes its own connection,
    ''' reporting P005 on success and P026 on failure.
    ''' </summary>
    Private Function FnSetDraft(ByVal Xmlstr As String) As String()

        ' The local strKeyID hides the class field of the same name, so the key read here is not
        ' seen by other methods.
        Dim strKeyID, strDraft As String
        Dim strFvals(2) As String
        Try
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' Reset so the draft gets an empty description rather than one left from an earlier
            ' call on this instance.
            strslabdet = ""
            ' Serialized before anything is changed, so the draft holds the screen as received.
            strDraft = objTTDepr.FnDSToXML(dsOM)

            strScrMVal = dsOM.Tables("ALM_tTimeBktEnt").Rows(0)("TimeBktID")
            strConn = objBConfg.GetCnStr()
            strUnqID = strMnuID & strUsrID & strLogDt
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

            objTxn.FuncCreateConnection(strUnqID, strConn)
            ' The draft insert or update and its commit happen in this one transaction.
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = "Y"
            With objDrafts
                If strKeyID = "" Then ''insert opr
                    strFvals = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, strOprBrID, strslabdet, strDraft, strUsrID, strLogDt)
                Else
                    strFvals = .FnUpdateDraft(strUnqID, strKeyID, strslabdet, strDraft, strUsrID, strLogDt)
                End If
            End With
            If strFvals(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                strTxnFlg = "N"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strLang, "MSG"), "")
                strFvals(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                strTxnFlg = "N"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Error", objTTDepr.FNReadResource("P026", strLang, "MSG"), "")
                strFvals(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If


            Return strFvals
        Catch ex As Exception
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Returns the "Value" of the first row that GetNextValue yields for the purpose and branch; if
    ''' the result has no table or no row, the function ends without a Return and gives Nothing.
    ''' </summary>
    Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As String
        Try
            Dim dsData, dsID As New DataSet

            With objSeqGen
                dsData = objTTDepr.FnXMLToDS(.GetNextValue(strUniqueID, strPurpose, strBrID), "")
                If dsData.Tables.Count > 0 Then
                    If dsData.Tables(0).Rows.Count > 0 Then
                        Return dsData.Tables(0).Rows(0)("Value")
                    End If
                End If
            End With
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Passes the current ID to SetNextValue and returns the sequence's "Value" when "Changed" is
    ''' anything but "0", otherwise the ID unchanged. The result must have a first table and row, or
    ''' the indexer throws.
    ''' </summary>
    Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As String
        Try
            Dim dsData As New DataSet
            Dim dsID As New DataSet, strVal As String

            With objSeqGen
                dsID = objTTDepr.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
                If dsID.Tables(0).Rows(0)("Changed") <> "0" Then
                    strVal = dsID.Tables(0).Rows(0)("Value")
                Else
                    strVal = strCurVal
                End If
            End With
            Return strVal
        Catch
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Gets an ID from the sequence for strPurpose and branch, first initializing the sequence when
    ''' GetCurrentValue yields no table or no row. When strOprn ends in "C", the next value is
    ''' passed to SetNextValue. If that reports "Changed" = "1", the next value is fetched and set
    ''' once more, and the second set's value is returned. For other operations the next value is
    ''' returned without SetNextValue; for example "NC" sets it and "N" does not.
    ''' </summary>
    Private Function FuncAcctID(ByVal UniqueId As String, ByVal strPurpose As String, Optional ByVal strBranchID As String = "", Optional ByVal strOprn As String = "", Optional ByVal strPrefix As String = "", Optional ByVal strSufix As String = "") As String

        Dim dsData As New DataSet
        Dim dsNextVal As New DataSet
        Dim ilist1 As New Collection
        Dim ilist As New Collection

        Dim errmsg1 As New Collection
        Dim infcount As Integer

        Dim strData As String
        Dim strVal As String

        Try
            With objSeqGen

                ''Get the Current Available Sequence Set

                strData = .GetCurrentValue(UniqueId, strPurpose, strBranchID)

                dsData = objTTDepr.FnXMLToDS(strData, "")
                If dsData.Tables.Count > 0 Then
                    If dsData.Tables(0).Rows.Count > 0 Then

                        ' A sequence row exists, so the next value is read directly.
                        strData = .GetNextValue(UniqueId, strPurpose, strPrefix, strSufix, strBranchID)

                        dsNextVal = objTTDepr.FnXMLToDS(strData, "")
                        If dsNextVal.Tables.Count > 0 Then
                            If dsNextVal.Tables(0).Rows.Count > 0 Then
                                If Right(strOprn, 1) = "C" Then

                                    ' Only one retry is made: whatever the second SetNextValue
                                    ' returns, its "Value" is used.
                                    strVal = .SetNextValue(UniqueId, dsNextVal.Tables(0).Rows(0)("Value"), strPurpose, dsNextVal.Tables(0).Rows(0)("ErrMsg"), strBranchID)
                                    If objTTDepr.FnXMLToDS(strVal, "").Tables(0).Rows(0)("Changed") = "1" Then
                                        strData = .GetNextValue(UniqueId, strPurpose, strPrefix, strSufix, strBranchID)

                                        dsNextVal = objTTDepr.FnXMLToDS(strData, "")
                                        If dsNextVal.Tables.Count > 0 Then
                                            If dsNextVal.Tables(0).Rows.Count > 0 Then
                                                strVal = .SetNextValue(UniqueId, dsNextVal.Tables(0).Rows(0)("Value"), strPurpose, dsNextVal.Tables(0).Rows(0)("ErrMsg"), strBranchID)
                                            End If
                                        End If
                                        FuncAcctID = objTTDepr.FnXMLToDS(strVal, "").Tables(0).Rows(0)("Value")
                                    Else
                                        FuncAcctID = objTTDepr.FnXMLToDS(strData, "").Tables(0).Rows(0)("Value")
                                    End If
                                Else
                                    FuncAcctID = objTTDepr.FnXMLToDS(strData, "").Tables(0).Rows(0)("Value")

                                End If
                            End If
                        End If
                    Else

                        ' Called with the fixed arguments 1, 1 and 10000 plus the caller's prefix
                        ' and suffix; the value is fetched only when the returned count is
                        ' positive, and otherwise nothing is assigned and the function returns
                        ' Nothing.
                        infcount = .InitializeSeqProperties(UniqueId, strPurpose, 1, 1, 10000, strPrefix, strSufix, "", "", strBranchID, 0, 0)

                        If infcount > 0 Then

                            strData = .GetNextValue(UniqueId, strPurpose, strPrefix, strSufix, strBranchID)
                            dsNextVal = objTTDepr.FnXMLToDS(strData, "")
                            If dsNextVal.Tables.Count > 0 Then
                                If dsNextVal.Tables(0).Rows.Count > 0 Then
                                    If Right(strOprn, 1) = "C" Then
                                        strVal = .SetNextValue(UniqueId, dsNextVal.Tables(0).Rows(0)("Value"), strPurpose, dsNextVal.Tables(0).Rows(0)("ErrMsg"), strBranchID)
                                        If objTTDepr.FnXMLToDS(strVal, "").Tables(0).Rows(0)("Changed") = "1" Then
                                            strData = .GetNextValue(UniqueId, strPurpose, strPrefix, strSufix, strBranchID)

                                            dsNextVal = objTTDepr.FnXMLToDS(strData, "")
                                            If dsNextVal.Tables.Count > 0 Then
                                                If dsNextVal.Tables(0).Rows.Count > 0 Then
                                                    strVal = .SetNextValue(UniqueId, dsNextVal.Tables(0).Rows(0)("Value"), strPurpose, dsNextVal.Tables(0).Rows(0)("ErrMsg"), strBranchID)
                                                End If
                                            End If
                                            FuncAcctID = objTTDepr.FnXMLToDS(strVal, "").Tables(0).Rows(0)("Value")
                                        Else
                                            FuncAcctID = objTTDepr.FnXMLToDS(strData, "").Tables(0).Rows(0)("Value")
                                        End If
                                    Else
                                        FuncAcctID = objTTDepr.FnXMLToDS(strData, "").Tables(0).Rows(0)("Value")
                                    End If
                                End If
                            End If

                        End If

                    End If
                Else
                    ' Same initialization path, taken when GetCurrentValue returns no table at
                    ' all.
                    infcount = .InitializeSeqProperties(UniqueId, strPurpose, 1, 1, 10000, strPrefix, strSufix, "", "", strBranchID, 0, 0)

                    If infcount > 0 Then

                        strData = .GetNextValue(UniqueId, strPurpose, strPrefix, strSufix, strBranchID)
                        dsNextVal = objTTDepr.FnXMLToDS(strData, "")
                        If dsNextVal.Tables.Count > 0 Then
                            If dsNextVal.Tables(0).Rows.Count > 0 Then
                                If Right(strOprn, 1) = "C" Then
                                    strVal = .SetNextValue(UniqueId, dsNextVal.Tables(0).Rows(0)("Value"), strPurpose, dsNextVal.Tables(0).Rows(0)("ErrMsg"), strBranchID)
                                    If objTTDepr.FnXMLToDS(strVal, "").Tables(0).Rows(0)("Changed") = "1" Then
                                        strData = .GetNextValue(UniqueId, strPurpose, strPrefix, strSufix, strBranchID)

                                        dsNextVal = objTTDepr.FnXMLToDS(strData, "")
                                        If dsNextVal.Tables.Count > 0 Then
                                            If dsNextVal.Tables(0).Rows.Count > 0 Then
                                                strVal = .SetNextValue(UniqueId, dsNextVal.Tables(0).Rows(0)("Value"), strPurpose, dsNextVal.Tables(0).Rows(0)("ErrMsg"), strBranchID)
                                            End If
                                        End If
                                        FuncAcctID = objTTDepr.FnXMLToDS(strVal, "").Tables(0).Rows(0)("Value")
                                    Else
                                        FuncAcctID = objTTDepr.FnXMLToDS(strData, "").Tables(0).Rows(0)("Value")
                                    End If
                                Else
                                    FuncAcctID = objTTDepr.FnXMLToDS(strData, "").Tables(0).Rows(0)("Value")
                                End If
                            End If
                        End If

                    End If

                End If

            End With
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Dispatches the read tags. For "V" and "M", a key-field validation in the business layer must
    ''' return "-1" before FnFetchDetls loads the record, and any other validation result is
    ''' returned as is. "G", "U" and "H" are looked up by HDU_PK_ID in FnFetchHDU.
    ''' </summary>
    Private Function FnView(ByVal strUnqID As String, ByVal XMLStr As String) As String()
        Try
            Dim strFvals(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            Select Case strOPRTN
                Case "V", "M"
                    objBL.ScrXmlSchema = XMLSchema
                    objBL.ScrXmlCaption = ScrCaptnSchema
                    strFvals = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                    If strFvals(0) = "-1" Then

                        strFvals = FnFetchDetls(strUnqID, XMLStr)
                    End If
                Case "G", "U", "H"
                    strFvals = FnFetchHDU(strUnqID, XMLStr)
            End Select
            Return strFvals
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Loads one time bucket for tags "V" and "M". It rebuilds dsOM as a "DETAIL" dataset holding
    ''' the fetched record plus copies of the request's TBLCONTROLDEF, TBLOMTASK and TBLCONTROL. For
    ''' "M", an unauthorized entry for the record is shown instead of the stored record when one
    ''' exists. Status fields are copied into the entity collection, and the final code picks the
    ''' reply message.
    ''' </summary>
    Private Function FnFetchDetls(ByVal strUnqID As String, ByVal XMLstr As String) As String()
        Dim strApprove, strSndToEdit As String
        Try
            Dim dsDets As DataSet
            Dim dtMSTab, dtCOMTab, dtOPRTab, dtCONTab As DataTable
            Dim dr As DataRow
            Dim i As Integer

            Dim strFvals(2) As String
            Dim strFvalsMsg() As String = New String(2) {}
            Dim intTimeBktID As Integer

            ' Create new DataTable instances.
            dsDets = New DataSet
            dtMSTab = New DataTable("ALM_tTimeBktEnt")
            dtCOMTab = New DataTable("TBLCONTROLDEF")
            dtCONTab = New DataTable("TBLOMTASK")
            dtOPRTab = New DataTable("TBLCONTROL")
            With objDAL
                objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                ''Assign ID
                intTimeBktID = dsOM.Tables("ALM_tTimeBktEnt").Rows(0)("TimeBktID")
                strScrMVal = intTimeBktID

                ' Copied before dsOM is replaced, since the new dataset is assembled from them.
                dtCOMTab = dsOM.Tables("TBLCONTROLDEF").Copy
                dtCONTab = dsOM.Tables("TBLOMTASK").Copy
                dtOPRTab = dsOM.Tables("TBLCONTROL").Copy

                If strOPRTN = "M" Then
                    ' For "M" an unauthorized entry takes precedence: "-1" means one was found,
                    ' and FnChkRtnDS loads it into dsOM with its status, while "0" falls through
                    ' to the stored record.
                    strFvals = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID"))
                    If strFvals(0) = "-1" Then
                        strFvals = FnChkRtnDS(objTTDepr.FnXMLToDS(strFvals(1), ""), XMLstr, strOPRTN)
                    End If
                End If
                ' And binds tighter than Or, so this reads (tag "M" with no unauthorized entry) or
                ' any tag other than "M"; any other code from the lookup skips the master read.
                If strOPRTN = "M" And strFvals(0) = "0" Or strOPRTN <> "M" Then
                    ' Flag "N" with the TimeBktID and an empty key; FnFetchHDU makes the same call
                    ' with "Y" and a key.
                    strFvals = objDAL.Fngetdata(strUnqID, "N", intTimeBktID, "")
                    If strFvals(0) <> "0" Then
                        dsDets = objTTDepr.FnXMLToDS(strFvals(1), "")

                        dtMSTab = dsDets.Tables(0).Copy
                        dtMSTab.TableName = "ALM_tTimeBktEnt"

                        ' A new DataSet is built instead of reusing the parsed one, so only these
                        ' four tables are returned.
                        dsOM = New DataSet
                        dsOM.Tables.Add(dtMSTab)
                        dsOM.Tables.Add(dtCOMTab)
                        dsOM.Tables.Add(dtCONTab)
                        dsOM.Tables.Add(dtOPRTab)
                        dsOM.DataSetName = "DETAIL"
                        dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID")
                        strFvals(0) = "-1"
                        strApprove = "Y"
                        strSndToEdit = "N"

                        Dim dsMod As New DataSet
                        ' Fills evRecModifiedStatus, evModifiedBy and evModifiedDate from
                        ' SendToEdit, LstModBy and LstModDt; an empty result leaves them as sent.
                        strFvalsMsg = .Func_SAM_sSlabRecdStat(strUnqID, intTimeBktID)
                        If strFvalsMsg(0) <> "0" Then
                            dsMod = objTTDepr.FnXMLToDS(strFvalsMsg(1), "")
                            If dsMod.Tables.Count > 0 Then
                                If dsMod.Tables(0).Rows.Count > 0 Then
                                    objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsMod.Tables(0).Rows(0)("SendToEdit"))
                                    objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsMod.Tables(0).Rows(0)("LstModBy"))
                                    objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsMod.Tables(0).Rows(0)("LstModDt"))
                                End If
                            End If

                        End If
                    End If
                End If
                ' Runs on every path; strApprove and strSndToEdit are set to "Y" and "N" only when
                ' the stored record was read.
                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID"), strApprove, strSndToEdit)
                strFvals(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                If strFvals(0) = "-1" Then
                    strFvalsMsg(0) = "-1"
                    strFvalsMsg(1) = strFvals(1)
                ElseIf strFvals(0) = "6" Then
                    strFvalsMsg(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "VALIDATION", objTTDepr.FNReadResource("P009", strLang, "MSG"), "")
                    strFvalsMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Else
                    If strOPRTN = "M" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validation", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "VALIDATION", objTTDepr.FNReadResource("P019", strLang, "MSG"), "")
                    End If
                    strFvalsMsg(0) = "0"
                    strFvalsMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
            End With
            Return strFvalsMsg

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Queues a change under strMnuID and strScrMVal. For "MC", an existing entry for this menu is
    ''' updated in place with the new XML, modifier and date, and a new one is inserted if there is
    ''' none. When _ParentMnuId is set and the parent has no entry, the parent's _ParentXML is
    ''' inserted first, and this record only if that succeeds. Insert failures are normalized to
    ''' "0"; success is "-1".
    ''' </summary>
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()
        Dim strfvals(2) As String
        Try


            With objUnAuth
                ' Initialized on every call, before the lookups below.
                .FuncInitComp()
                If Oprtn = "MC" Then
                    strfvals = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                    If strfvals(0) = "0" Then
                        If _ParentMnuId <> "" Then
                            ' Parent "0" means no parent entry exists, so one is created from
                            ' _ParentXML before this record's; an existing parent entry is left
                            ' alone and only this record is inserted.
                            strfvals = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                            If strfvals(0) = "0" Then
                                strfvals = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strslabdet, strUsrID, strLogDt, _ParentXML)
                                If strfvals(0) = "-1" Then
                                    strfvals = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strslabdet, strUsrID, strLogDt, Xmlstr)
                                    If strfvals(0) <> "-1" Then
                                        strfvals(0) = "0"
                                    End If
                                Else
                                    strfvals(0) = "0"
                                End If
                            Else
                                strfvals = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strslabdet, strUsrID, strLogDt, Xmlstr)
                                If strfvals(0) <> "-1" Then
                                    strfvals(0) = "0"
                                End If
                            End If
                        Else
                            strfvals = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strslabdet, strUsrID, strLogDt, Xmlstr)
                            If strfvals(0) <> "-1" Then
                                strfvals(0) = "0"
                            End If
                        End If
                    Else
                        ' An entry for this menu exists, so it is replaced with the new XML,
                        ' description, modifier and date; the parent is not touched.
                        strfvals = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strslabdet, Xmlstr, ModBy, ModDt)
                    End If
                Else
                    If _ParentMnuId <> "" Then
                        strfvals = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                        If strfvals(0) = "0" Then
                            strfvals = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strslabdet, strUsrID, strLogDt, _ParentXML)
                            If strfvals(0) = "-1" Then
                                strfvals = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strslabdet, strUsrID, strLogDt, Xmlstr)
                                If strfvals(0) <> "-1" Then
                                    strfvals(0) = "0"
                                End If
                            Else
                                strfvals(0) = "0"
                            End If
                        Else
                            strfvals = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strslabdet, strUsrID, strLogDt, Xmlstr)
                            If strfvals(0) <> "-1" Then
                                strfvals(0) = "0"
                            End If
                        End If
                    Else
                        strfvals = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strslabdet, strUsrID, strLogDt, Xmlstr)
                        If strfvals(0) <> "-1" Then
                            strfvals(0) = "0"
                        End If
                    End If

                End If
            End With
            Return strfvals
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Loads a record by HDU_PK_ID for tags "G" (draft), "U" (unauthorized entry) and "H" (DAL read
    ''' with flag "Y"). Any result other than "-1" appends V017 and rebuilds the reply from dsOM as
    ''' it stands.
    ''' </summary>
    Private Function FnFetchHDU(ByVal strUnqID As String, ByVal XMLstr As String) As String()
        Try
            Dim dsHDU As DataSet
            Dim dtMSTab, dtCOMTab, dtOPRTab As DataTable
            Dim dr As DataRow
            Dim i As Integer
            Dim strFvals(2) As String
            Dim strFvals1(2) As String

            ' Create new DataTable instances.
            dsHDU = New DataSet
            dtMSTab = New DataTable("ALM_tTimeBktEnt")
            dtCOMTab = New DataTable("TBLCONTROLDEF")
            dtOPRTab = New DataTable("TBLOMTASK")
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            OprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            If strKeyID <> "" Then
                If strOPRTN = "G" Then
                    ' The draft body is looked up by key, and FnChkRtnDS unpacks it on "-1".
                    strFvals = objDrafts.FnGetDraft(strUnqID, strKeyID)
                    If strFvals(0) = "-1" Then
                        strFvals = FnChkRtnDS(objTTDepr.FnXMLToDS(strFvals(1), ""), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "U" Then
                    ' The unauthorized entry is looked up by key and unpacked the same way.
                    strFvals = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                    If strFvals(0) = "-1" Then
                        strFvals = FnChkRtnDS(objTTDepr.FnXMLToDS(strFvals(1), ""), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "H" Then
                    ' For "H" the reply carries only the record, TBLCONTROLDEF and TBLOMTASK;
                    ' TBLCONTROL is not added to the new dsOM.
                    dtCOMTab = dsOM.Tables("TBLCONTROLDEF").Copy
                    dtOPRTab = dsOM.Tables("TBLOMTASK").Copy
                    strFvals = objDAL.Fngetdata(strUnqID, "Y", "", strKeyID)
                    If strFvals(0) = "-1" Then
                        dsHDU = objTTDepr.FnXMLToDS(strFvals(1), "")
                        dtMSTab = dsHDU.Tables(0).Copy
                        dtMSTab.TableName = "ALM_tTimeBktEnt"

                        dsOM = New DataSet
                        dsOM.Tables.Add(dtMSTab)
                        dsOM.Tables.Add(dtCOMTab)
                        dsOM.Tables.Add(dtOPRTab)
                        dsOM.DataSetName = "DETAIL"
                        If strFvals(0) = "-1" Then
                            Dim dsMod As New DataSet
                            strFvals1 = objDAL.Func_SAM_sSlabRecdStat(strUnqID, dsOM.Tables("ALM_tTimeBktEnt").Rows(0)("TimeBktID"))
                            If strFvals1(0) <> "0" Then
                                dsMod = objTTDepr.FnXMLToDS(strFvals1(1), "")
                                If dsMod.Tables.Count > 0 Then
                                    If dsMod.Tables(0).Rows.Count > 0 Then
                                        objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsMod.Tables(0).Rows(0)("SendToEdit"))
                                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsMod.Tables(0).Rows(0)("LstModBy"))
                                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsMod.Tables(0).Rows(0)("LstModDt"))
                                    End If
                                End If

                            End If
                            ' The flags are passed as "N", "N" here, while FnFetchDetls passes
                            ' "Y", "N" after a stored read.
                            objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, OprBrID, "N", "N")

                            strFvals(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    End If
                End If
            Else
                ' A blank key means nothing can be looked up; code "0" makes the step below add
                ' V017 and rebuild the reply from dsOM.
                strFvals(0) = "0"
                strFvals(1) = XMLstr
            End If
            If strFvals(0) <> "-1" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validation", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                strFvals(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If

            Return strFvals
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Unpacks a stored dataset: the first cell of DS's first row is the XML of a full screen
    ''' dataset, which replaces dsOM. The current request's HDU_PK_ID and branch are written back
    ''' into it, and for "U" and "M" the record status is refreshed as in FnFetchDetls. Returns "-1"
    ''' when the inner dataset has rows and "0" when it is empty.
    ''' </summary>
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        Try
            Dim dsOTemp As New DataSet
            Dim strFvals(2) As String
            Dim DraftData, KeyVal As String
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            OprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            KeyVal = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            ' If DS itself has no table or row, slot 0 is never set, so callers testing for "-1"
            ' take it as failure and the reply is built from the request's dataset.
            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    DraftData = DS.Tables(0).Rows(0)(0)
                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(DraftData, "")
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            dsOM = New DataSet
                            dsOM = DS.Copy
                            ' HDU_PK_ID and branch come from the current request, not from the
                            ' stored XML.
                            dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = KeyVal
                            dsOM.Tables("TBLCONTROL").Rows(0)("OprBrID") = OprBrID
                            strFvals(0) = "-1"
                            ' The choice uses the Oprtn parameter, but the strOPRTN field is what
                            ' is passed to FnReturnRecStatusEnt.
                            If Oprtn = "U" Or Oprtn = "M" Then
                                Dim dsStat As New DataSet
                                Dim strStat() As String
                                strStat = objDAL.Func_SAM_sSlabRecdStat(strUnqID, dsOM.Tables("ALM_tTimeBktEnt").Rows(0)("TimeBktID"))
                                If strStat(0) <> "0" Then
                                    dsStat = objTTDepr.FnXMLToDS(strStat(1), "")
                                    If dsStat.Tables.Count > 0 Then
                                        If dsStat.Tables(0).Rows.Count > 0 Then
                                            objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsStat.Tables(0).Rows(0)("SendToEdit"))
                                            objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsStat.Tables(0).Rows(0)("LstModBy"))
                                            objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsStat.Tables(0).Rows(0)("LstModDt"))
                                        End If
                                    End If

                                End If
                                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, OprBrID, "N", "N")
                            End If

                        Else
                            strFvals(0) = "0"
                        End If
                    Else
                        strFvals(0) = "0"
                    End If
                End If
            End If
            strFvals(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strFvals
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds the Description text "lower - upper" from the six limit columns in the first row of
    ''' the first table. Lower parts are joined with ", " and have no units; upper parts carry "
    ''' Years", " Months" and " Days". Example: lower 1, 0, 15 and upper 2, 6, 0 give "1, 15 - 2
    ''' Years, 6 Months".
    ''' </summary>
    Private Function FnSlabDetails(ByVal dsslab As DataSet) As String
        Try
            Dim Lyr, Lmn, Ldys, Uyrs, Umns, Udys, Ldet, Udet As String
            Lyr = dsslab.Tables(0).Rows(0)("LowerLmtYrs")
            Lmn = dsslab.Tables(0).Rows(0)("LowerLmtMns")
            Ldys = dsslab.Tables(0).Rows(0)("LowerLmtDays")
            Uyrs = dsslab.Tables(0).Rows(0)("UpperLmtYrs")
            Umns = dsslab.Tables(0).Rows(0)("UpperLmtMns")
            Udys = dsslab.Tables(0).Rows(0)("UpperLmtDays")
            Ldet = "0"
            Udet = "0"
            ' A part is kept only if its text is not exactly "0", so "00" or a blank counts as a
            ' value.
            If Lyr <> "0" Then
                Ldet = Lyr
            End If
            If Lmn <> "0" Then
                ' While Ldet is still the "0" placeholder nothing has been added yet, so the
                ' placeholder is dropped instead of joined.
                If Ldet <> "0" Then
                    Ldet = Ldet & ", "
                Else
                    Ldet = ""
                End If
                Ldet = Ldet & Lmn
            End If
            If Ldys <> "0" Then
                If Ldet <> "0" Then
                    Ldet = Ldet & ", "
                Else
                    Ldet = ""
                End If
                Ldet = Ldet & Ldys
                If Ldet = "" Then
                    Ldet = "0"
                End If
            End If

            If Uyrs <> "0" Then

                Udet = Uyrs & " Years"

            End If
            If Umns <> "0" Then

                If Udet <> "0" Then
                    Udet = Udet & ", "
                Else
                    Udet = ""
                End If
                Udet = Udet & Umns & " Months"

            End If
            If Udys <> "0" Then

                If Udet <> "0" Then
                    Udet = Udet & ", "
                Else
                    Udet = ""
                End If
                Udet = Udet & Udys & " Days"
                If Udet = "" Then
                    Udet = "0"
                End If
            End If
            ' All six parts "0" give "0 - 0"; lower 0, 3, 0 and upper 0, 0, 30 give "3 - 30 Days".
            Return Ldet & " - " & Udet

        Catch ex As Exception
            Throw
        End Try
    End Function

End Class
End Namespace
