' Serves the requests of a calculation screen. Each public entry point parses the incoming XML
' into an entity-variable collection (ColnEntVar) and a dataset (dsOM), then reads session values
' such as user, menu, operation tag and branch from that collection. It answers with a
' three-element string array whose first element is a status ("-1" success, "0" failure) and whose
' second is XML rebuilt from the dataset. Calculations run only when FnSetToDB receives operation
' tag "E": FnConfirm opens a keyed connection and validates, then FnExecALMCalc runs one of three
' database calculations inside a transaction. Parsed input and keys live in instance fields, so
' overlapping calls on one instance overwrite each other's state.
Imports WELNONO.DAL_WELNONO
Imports WELNONO.ALM.BL
Imports WELNONO.ALM.DAL
Imports WELNONO.BS_Common
Imports WELNONO.WELNONOGEN
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTDraft

Namespace ALM.OM
Public Class OM_ALMCalc
    ''' <summary>
    ''' Dataset parsed from the latest request; FnInitPage and FnRtnListItem replace it with a new
    ''' instance before parsing, and FnExecALMCalc reads TBLCONTROL from it.
    ''' </summary>
    Private dsOM As DataSet
    ''' <summary>
    ''' Filled by FuncGetXMLString and read by FnRtnEntColValue to get values such as evUsrId; it is
    ''' passed back when the response XML is built.
    ''' </summary>
    Private ColnEntVar() As Collection
    Private strLang As String
    ''' <summary>
    ''' Holds "Y" only while a transaction begun in FnExecALMCalc is open, so its exception handler
    ''' rolls back only a transaction that exists; it is set back to "N" after commit or rollback.
    ''' </summary>
    Private strTxnFlg As String = "N"
    Private strKeyID As String
    Private strScrMVal As String
    Private strConn As String
    Private StrErrMsg As String
    Private XMLSchema As String
    Private ScrCaptnSchema As String
    Private strScrID As String
    Private strUsrID As String
    Private OprBrID As String
    Private strOprBrID As String
    Private strOPRTN As String
    Private strMnuID As String
    Private strLogDt As String
    ''' <summary>
    ''' Connection key made of menu ID, user ID and log date-time, in that order; create, begin,
    ''' commit, rollback and close must all use the same value to reach the same connection.
    ''' </summary>
    Private strUnqID As String
    Private strTName As String
    Private strslabID As String
    Private strDatetime As String
    Private strLyears As String
    Private strLMon As String
    Private strLDay As String
    Private strUYears As String
    Private strUmon As String
    Private strUday As String
    Private strLAmt As String
    Private strUAmt As String
    Private dsUna As New DataSet
    Private strLper As String
    Private strUper As String
    Private strslabdet As String
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String
    ' Address Object
    Private objAdds As New DAL_Address
    Private objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Private objDALBSy As New WELNONO.DAL_WELNONO.clsWELNONO
    Private objBL As New WELNONO.ALM.BL.BL_ALMCalc
    Private objDAL As New WELNONO.ALM.DAL.DAL_ALMCalc
    Private objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Private objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Private objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Private objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objDrafts As New WELNONOFRW.FRW.TTDraft.DAL_Draft

    Property ScrXmlSchema() As String
        Get
            Return XMLSchema
        End Get
        Set(ByVal value As String)
            XMLSchema = value
        End Set
    End Property
    Property ScrXmlCaption() As String
        Get
            Return ScrCaptnSchema
        End Get
        Set(ByVal value As String)
            ScrCaptnSchema = value
        End Set
    End Property
    Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property
    Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property
    Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property
    ''' <summary>
    ''' Parses the request and echoes the dataset back with status "-1"; the shown body runs no
    ''' query of its own.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional AllowOverride As Boolean = False) As String()
        Dim strFnXML(2) As String
        Try
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strFnXML(0) = "-1"
            strFnXML(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strFnXML

        Catch ex As Exception
            Throw

        Finally
            objTxn.FuncCloseConnection(strUnqID)

        End Try
    End Function
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strFnXML(2) As String

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")

            ' Only tag "E" is handled; any other tag returns the freshly declared array, whose
            ' elements are all Nothing.
            Select Case strOPRTN
                Case "E"
                    strFnXML = FnConfirm(XMLStr, AllowOverride)
            End Select

            Return strFnXML

        Catch ex As Exception
            Throw
        End Try
    End Function
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional AllowOverride As Boolean = False) As String()
        Try
            Dim strFnXML(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            ' Unlike the other entry points, the log date is read from evLogDt here, while
            ' evDateTime goes into strDatetime.
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strDatetime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")

            strFnXML(0) = "-1"
            strFnXML(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strFnXML
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Whatever Ctrl and EventName are, the parsed dataset is returned unchanged with status "-1".
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim dspos As DataSet
        Dim dsIns As New DataSet
        Try
            Dim strFnXML(2), strTypId, strPosId, strTod, strAPID, strEPId As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strFnXML(0) = "-1"
            strFnXML(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strFnXML
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim strFnXML(2) As String
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' Requires TBLCONTROL with at least one row; branch and as-on date are seeded from the
            ' session so FnExecALMCalc can later read them back from these same columns.
            dsOM.Tables("TBLCONTROL").Rows(0)("BrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            dsOM.Tables("TBLCONTROL").Rows(0)("AsOnDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strFnXML(0) = "-1"
            strFnXML(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strFnXML
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function FnRtnListItem(ByVal purpose As String, ByVal XMLStr As String) As String
        Try
            dsOM = New DataSet
            Dim ColVar As New Collection
            Dim ColList As New Collection
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            ' Built in the same order as in FnConfirm, so both produce the same key for the same
            ' menu, user and time.
            strUnqID = strMnuID + strUsrID + strLogDt

            Select Case purpose
                Case "SLAB"

            End Select
            objDALBSy.FuncInitComp()
            ' The dataset returned by the list lookup replaces dsOM and is sent back as a plain
            ' XML string, not as a status array.
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, ColList, ColVar)

            Return objTTDepr.FnDSToXML(dsOM)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Relies on strMnuID, strUsrID, strLogDt and strOPRTN having been set by FnSetToDB; the
    ''' connection opened here is closed in Finally whether validation or the calculation succeeds
    ''' or throws.
    ''' </summary>
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strFnXML(2) As String
            strConn = objBConfg.GetCnStr
            strUnqID = strMnuID + strUsrID + strLogDt
            objTxn.FuncCreateConnection(strUnqID, strConn)

            Select Case strOPRTN
                Case "E"
                    ' The validator receives this screen's schema and captions so it can interpret
                    ' the same XML.
                    objBL.ScrXmlSchema = XMLSchema
                    objBL.ScrXmlCaption = ScrXmlCaption
                    strFnXML = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                    ' A validation status of "0" skips the calculation and returns the validator's
                    ' own array; any other status goes on to the calculation.
                    If strFnXML(0) <> "0" Then
                        strFnXML = FnExecALMCalc(strUnqID, XMLStr, AllowOverride)
                    End If
            End Select
            Return strFnXML
        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Parses the XML again and takes branch, as-on date and calculation type from the first
    ''' TBLCONTROL row, so the values typed on the screen, not the session values, drive the run.
    ''' </summary>
    Private Function FnExecALMCalc(ByVal strUnqID As String, ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strFnXML(2) As String
            Dim dspos As New DataSet
            Dim dsIns As New DataSet
            Dim strsdrMeaCrcy As String
            Dim strAsOnDt, strBrID As String
            Dim strFnXML2(2) As String
            Dim strOPTime As String
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strBrID = dsOM.Tables("TBLCONTROL").Rows(0)("BrID")
            strAsOnDt = dsOM.Tables("TBLCONTROL").Rows(0)("AsOnDt")
            Dim strCalc As String = dsOM.Tables("TBLCONTROL").Rows(0)("Type")

            Try
                ' Serializable isolation keeps other transactions from changing the rows the
                ' calculation reads until commit or rollback.
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.Serializable)
                strTxnFlg = "Y"


                ' The Type value picks one of three DAL procedures, each given the same connection
                ' key, branch and as-on date. With any other value no procedure runs, strFnXML2(0)
                ' stays Nothing, which VB compares as an empty string, so the test below fails and
                ' the empty transaction is rolled back with status "0".
                If strCalc = "TB" Then


                    strFnXML2 = objDAL.Fn_ALM_sTimeBktCalc(strUnqID, strBrID, strAsOnDt, StrErrMsg)

                ElseIf strCalc = "IRB" Then

                    strFnXML2 = objDAL.Fn_ALM_sIRBktCalc(strUnqID, strBrID, strAsOnDt, StrErrMsg)

                ElseIf strCalc = "IRTB" Then

                    strFnXML2 = objDAL.Fn_ALM_sIRTimeBktCalc(strUnqID, strBrID, strAsOnDt, StrErrMsg)

                End If

                ' The DAL reports success as "-1"; for example ("-1", message) commits and returns
                ' ("-1", XML carrying that message), while any other first element rolls back and
                ' returns "0".
                If strFnXML2(0) = "-1" Then
                    objTxn.FuncCommitTransaction(strUnqID)
                    strTxnFlg = "N"
                    strFnXML(0) = "-1"
                    ' The DAL's second element is placed in StrErrMsg so the response XML carries
                    ' the procedure's message on success as well as on failure.
                    StrErrMsg = strFnXML2(1)
                    strFnXML(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Else
                    objTxn.FuncRollbackTransaction(strUnqID)
                    strTxnFlg = "N"
                    strFnXML(0) = "0"
                    StrErrMsg = strFnXML2(1)
                    strFnXML(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
                Return strFnXML
            Catch ex As Exception
                ' If FuncBeginTransaction itself throws, the flag is still "N" and no rollback is
                ' attempted; after the rollback the exception is rethrown to the caller.
                If strTxnFlg = "Y" Then
                    objTxn.FuncRollbackTransaction(strUnqID)
                End If
                Throw
            End Try

        Finally

        End Try
    End Function
End Class
End Namespace
