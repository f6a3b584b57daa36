Imports WELNONOFRW.FRW.TTUnAuthorized

''' <summary>
''' Validation of the category-to-GL-head link screen: the category (FAS_tGLCatgMst) and its grid
''' of GL heads (TBLCONTROL.CatgHeadLnk_GrdXml). Element 1 of a result is the message XML, which
''' the OM wraps itself.
''' </summary>
Public Class BL_CatgGLLink
    Inherits ALM.BL.BL_Screen

    Private objUnAuth As New TTUnAuthorized

    Public Sub New()
        MyBase.New("FAS_tGLCatgMst")
    End Sub

    ''' <summary>
    ''' "0" when CatgPurpId is missing; "-1" when the category is in neither the master nor the
    ''' approval queue; "1" when it is.
    ''' </summary>
    Public Function FnKeyvaldtn(ByVal strUnqID As String, ByVal strXML As String) As String()
        Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing, StrErrMsg As String = ""
        objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, ds, StrErrMsg, ScrXmlSchema)
        Dim dr As DataRow = ds.Tables(strTable).Rows(0)
        If FnCell(dr, "CatgPurpId") = "" Then Return {"0", FnFault(StrErrMsg, "V101", objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang"), FnCaption("CatgPurpId"))}
        Return {If(FnExists(strUnqID, ColnEntVar, dr), "1", "-1"), StrErrMsg}
    End Function

    ''' <summary>
    ''' "0" with one message per fault: CatgPurpId or CatgName missing, a grid with no rows, a GL
    ''' head twice in the grid. Else "-1" for a new category (insert), "1" for one that exists.
    ''' </summary>
    Public Function FnRecordValidation(ByVal strUnqID As String, ByVal strXML As String) As String()
        Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing, StrErrMsg As String = ""
        objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, ds, StrErrMsg, ScrXmlSchema)
        Dim strLang As String = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
        Dim strMsgsIn As String = StrErrMsg
        Dim dr As DataRow = ds.Tables(strTable).Rows(0)
        For Each strField In {"CatgPurpId", "CatgName"}
            If FnCell(dr, strField) = "" Then StrErrMsg = FnFault(StrErrMsg, "V101", strLang, FnCaption(strField))
        Next
        Dim dsGrid As DataSet = objTTDepr.FnXMLToDS(FnCell(ds.Tables("TBLCONTROL").Rows(0), "CatgHeadLnk_GrdXml"))
        Dim lstHeads As List(Of String) = If(dsGrid.Tables.Count = 0, New List(Of String), dsGrid.Tables(0).Rows.Cast(Of DataRow)().Select(Function(r) FnCell(r, "GLHeadID")).ToList())
        If lstHeads.Count = 0 Then StrErrMsg = FnFault(StrErrMsg, "V108", strLang)
        For Each grpHead In lstHeads.GroupBy(Function(h) h).Where(Function(g) g.Count() > 1)
            StrErrMsg = FnFault(StrErrMsg, "V109", strLang, grpHead.Key)
        Next
        If StrErrMsg <> strMsgsIn Then Return {"0", StrErrMsg}
        Return {If(FnExists(strUnqID, ColnEntVar, dr), "1", "-1"), StrErrMsg}
    End Function

    Private Function FnExists(ByVal strUnqID As String, ByVal ColnEntVar() As Collection, ByVal dr As DataRow) As Boolean
        If objTxn.FuncExecQuery(strUnqID, "SELECT 1 FROM FAS_tGLCatgMst WHERE CatgPurpId = @0 AND CatgId = @1", FnCell(dr, "CatgPurpId"), FnCell(dr, "CatgId")).Tables(0).Rows.Count > 0 Then Return True
        Return objUnAuth.FnFetchFrmUnAuth(strUnqID, objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId"), FnCell(dr, "CatgPurpId") & "|" & FnCell(dr, "CatgId"),
                                          objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId"))(0) = "-1"
    End Function
End Class
