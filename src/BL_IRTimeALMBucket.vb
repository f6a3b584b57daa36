''' <summary>
''' Validation of the ALM data screen: the key (FAS_tGLCatgMst.CatgPurpId and ALM_tTimeBktData's
''' CataID, BrId, PrdId, AsOnDate) and the grid of amounts per time and IR bucket
''' (TBLCONTROL.GrdTimeBkt_GrdXml). Element 1 of a result is the message XML, which the OM wraps.
''' </summary>
Public Class BL_IRTimeALMBucket
    Inherits ALM.BL.BL_Screen

    Public Sub New()
        MyBase.New("ALM_tTimeBktData")
    End Sub

    ''' <summary>
    ''' "0" with one message per fault: a key part missing, an unknown branch, product or category.
    ''' Else "-1" when no rows are stored for the key, "1" when they are.
    ''' </summary>
    Public Function FnKeyvaldtn(ByVal strUnqID As String, ByVal strXML As String) As String()
        Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing, StrErrMsg As String = ""
        objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, ds, StrErrMsg, ScrXmlSchema)
        Dim strLang As String = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
        Dim strMsgsIn As String = StrErrMsg
        Dim strPurp As String = FnCell(ds.Tables("FAS_tGLCatgMst").Rows(0), "CatgPurpId")
        If strPurp = "" Then StrErrMsg = FnFault(StrErrMsg, "V101", strLang, FnCaption("CatgPurpId", "FAS_tGLCatgMst"))
        Dim dr As DataRow = ds.Tables(strTable).Rows(0)
        For Each strField In {"CataID", "BrId", "PrdId", "AsOnDate"}
            If FnCell(dr, strField) = "" Then StrErrMsg = FnFault(StrErrMsg, "V101", strLang, FnCaption(strField))
        Next
        For Each arrCheck In {({"BrId", "SELECT 1 FROM GEN_tBrMst WHERE BrID = @0"}), ({"PrdId", "SELECT 1 FROM GEN_tPrdMst WHERE PrdID = @0"}),
                              ({"CataID", "SELECT 1 FROM FAS_tGLCatgMst WHERE CatgId = @0 AND CatgPurpId = @1"})}
            Dim strValue As String = FnCell(dr, arrCheck(0))
            If strValue <> "" AndAlso objTxn.FuncExecQuery(strUnqID, arrCheck(1), strValue, strPurp).Tables(0).Rows.Count = 0 Then
                StrErrMsg = FnFault(StrErrMsg, "V110", strLang, FnCaption(arrCheck(0)), strValue)
            End If
        Next
        If StrErrMsg <> strMsgsIn Then Return {"0", StrErrMsg}
        Return {If(FnRowsStored(strUnqID, ds), "1", "-1"), StrErrMsg}
    End Function

    ''' <summary>
    ''' "0" with one message per fault of a grid row: a TimeBktID or IRBktID that is not an approved
    ''' bucket, an Amount that is not a number, a TimeBktID/IRBktID pair given twice. Else "1" when
    ''' rows are stored for the key, "-1" when it is new.
    ''' </summary>
    Public Function FnRecordValidation(ByVal strUnqID As String, ByVal strXML As String) As String()
        Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing, StrErrMsg As String = ""
        objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, ds, StrErrMsg, ScrXmlSchema)
        Dim strLang As String = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
        Dim strMsgsIn As String = StrErrMsg
        Dim dsGrid As DataSet = objTTDepr.FnXMLToDS(FnCell(ds.Tables("TBLCONTROL").Rows(0), "GrdTimeBkt_GrdXml"))
        Dim lstPairs As New List(Of String)
        For Each drGrid As DataRow In If(dsGrid.Tables.Count = 0, {}, dsGrid.Tables(0).Rows.Cast(Of DataRow)())
            For Each arrBucket In {({"TimeBktID", "ALM_tTimeBktEnt"}), ({"IRBktID", "ALM_tIRBktEnt"})}
                If objTxn.FuncExecQuery(strUnqID, "SELECT 1 FROM " & arrBucket(1) & " WHERE " & arrBucket(0) & " = @0 AND Approve = 'Y'", FnCell(drGrid, arrBucket(0))).Tables(0).Rows.Count = 0 Then
                    StrErrMsg = FnFault(StrErrMsg, "V111", strLang, FnCaption(arrBucket(0)), FnCell(drGrid, arrBucket(0)))
                End If
            Next
            If Not FnNumber(FnCell(drGrid, "Amount"), 0) Then StrErrMsg = FnFault(StrErrMsg, "V112", strLang, FnCaption("Amount"))
            Dim strPair As String = FnCell(drGrid, "TimeBktID") & "|" & FnCell(drGrid, "IRBktID")
            If lstPairs.Contains(strPair) Then StrErrMsg = FnFault(StrErrMsg, "V113", strLang, strPair.Split("|"c))
            lstPairs.Add(strPair)
        Next
        If StrErrMsg <> strMsgsIn Then Return {"0", StrErrMsg}
        Return {If(FnRowsStored(strUnqID, ds), "1", "-1"), StrErrMsg}
    End Function

    Private Function FnRowsStored(ByVal strUnqID As String, ByVal ds As DataSet) As Boolean
        Dim dr As DataRow = ds.Tables(strTable).Rows(0)
        Return objTxn.FuncExecQuery(strUnqID, "SELECT 1 FROM ALM_tTimeBktData WHERE CatgPurpId = @0 AND CataID = @1 AND BrID = @2 AND PrdID = @3 AND AsOnDate = @4",
                                    FnCell(ds.Tables("FAS_tGLCatgMst").Rows(0), "CatgPurpId"), FnCell(dr, "CataID"), FnCell(dr, "BrId"), FnCell(dr, "PrdId"), FnCell(dr, "AsOnDate")).Tables(0).Rows.Count > 0
    End Function
End Class
