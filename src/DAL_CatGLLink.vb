''' <summary>
''' The category master FAS_tGLCatgMst and its GL head links FAS_tGLCatgHeadLnk, one link row per
''' grid row of TBLCONTROL.CatgHeadLnk_GrdXml. The writes return {status, the message XML they
''' were given plus their own message}.
''' </summary>
Public Class DAL_CatGLLink
    Inherits ALM.DAL.DAL_Screen

    Private Shared ReadOnly KeyCols As String() = {"CatgPurpId", "CatgId"}

    ''' <summary>
    ''' Inserts the category and its link rows with the flags that the message carries (strapp,
    ''' "Y" when approved, is among them as Approve). A category that exists gives "0".
    ''' </summary>
    Public Function FuncInsCataData(ByVal strUnqID As String, ByVal strXML As String, ByVal strapp As String, ByVal blnAllowOverride As String) As String()
        Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing, StrErrMsg As String = ""
        objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, ds, StrErrMsg)
        Dim strLang As String = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
        Dim dr As DataRow = ds.Tables(0).Rows(0)
        If FnExists(strUnqID, dr) Then Return objRows.FnResult("0", StrErrMsg, "V105", strLang, "CatgId")
        objRows.FnInsertRow(strUnqID, "FAS_tGLCatgMst", dr)
        FnWriteLinks(strUnqID, ds, dr)
        Return objRows.FnResult("-1", StrErrMsg, "P001", strLang)
    End Function

    ''' <summary>
    ''' strAuthFlag "Y": the change goes to a checker, so the category and its links are only
    ''' marked SendToEdit "Y"; "R": it was rejected, so they are marked Reject "Y"; else the
    ''' values and flags that the message carries are written (strApprove "Y" when they are
    ''' approved, which the message's Approve carries too) and the links become those of the
    ''' grid. A category that does not exist gives "0".
    ''' </summary>
    Public Function FuncUpdCataData(ByVal strUnqID As String, ByVal strXML As String, ByVal blnAllowOverride As String, ByVal strAuthFlag As String, ByVal strApprove As String) As String()
        Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing, StrErrMsg As String = ""
        objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, ds, StrErrMsg)
        Dim strLang As String = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
        Dim dr As DataRow = ds.Tables(0).Rows(0)
        If Not FnExists(strUnqID, dr) Then Return objRows.FnResult("0", StrErrMsg, "V017", strLang)
        If strAuthFlag = "Y" OrElse strAuthFlag = "R" Then
            For Each strTable In {"FAS_tGLCatgMst", "FAS_tGLCatgHeadLnk"}
                objTxn.FuncExecNonQuery(strUnqID, "UPDATE " & strTable & " SET " & If(strAuthFlag = "Y", "SendToEdit", "Reject") & " = 'Y' WHERE " &
                                        ALM.DAL.DAL_Rows.FnWhere(KeyCols), dr("CatgPurpId"), dr("CatgId"))
            Next
        Else
            objRows.FnUpdateRow(strUnqID, "FAS_tGLCatgMst", dr, KeyCols)
            objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM FAS_tGLCatgHeadLnk WHERE " & ALM.DAL.DAL_Rows.FnWhere(KeyCols), dr("CatgPurpId"), dr("CatgId"))
            FnWriteLinks(strUnqID, ds, dr)
        End If
        Return objRows.FnResult("-1", StrErrMsg, "P001", strLang)
    End Function

    ''' <summary>
    ''' "-1" with the category's link rows, each with CatgName, AuthID (the user who approved it)
    ''' and AuthAddress (empty text); "0" when it has none.
    ''' </summary>
    Public Function FuncSelCataData(ByVal strUnqID As String, ByVal strCatgPurpId As String, ByVal strCatgId As String) As String()
        Dim ds As DataSet = objTxn.FuncExecQuery(strUnqID, "SELECT L.GLHeadID, L.GrdRecStatus, M.CatgName, IFNULL(L.LstApprvdBy, '') AS AuthID, '' AS AuthAddress " &
                                                 "FROM FAS_tGLCatgHeadLnk L JOIN FAS_tGLCatgMst M ON M.CatgPurpId = L.CatgPurpId AND M.CatgId = L.CatgId " &
                                                 "WHERE L.CatgPurpId = @0 AND L.CatgId = @1 ORDER BY L.rowid", strCatgPurpId, strCatgId)
        Return {If(ds.Tables(0).Rows.Count > 0, "-1", "0"), objTTDepr.FnDSToXML(ds)}
    End Function

    Private Function FnExists(ByVal strUnqID As String, ByVal dr As DataRow) As Boolean
        Return objTxn.FuncExecQuery(strUnqID, "SELECT 1 FROM FAS_tGLCatgMst WHERE " & ALM.DAL.DAL_Rows.FnWhere(KeyCols), dr("CatgPurpId"), dr("CatgId")).Tables(0).Rows.Count > 0
    End Function

    ''' <summary>
    ''' One link row per grid row; a column that the grid row does not carry takes the category
    ''' row's value (its key, flags and audit stamps).
    ''' </summary>
    Private Sub FnWriteLinks(ByVal strUnqID As String, ByVal ds As DataSet, ByVal drMst As DataRow)
        Dim dsGrid As DataSet = objTTDepr.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0)("CatgHeadLnk_GrdXml"))
        If dsGrid.Tables.Count = 0 Then Return
        objRows.FnInheritCols(strUnqID, "FAS_tGLCatgHeadLnk", dsGrid.Tables(0), drMst)
        For Each drGrid As DataRow In dsGrid.Tables(0).Rows
            objRows.FnInsertRow(strUnqID, "FAS_tGLCatgHeadLnk", drGrid)
        Next
    End Sub
End Class
