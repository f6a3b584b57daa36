''' <summary>
''' ALM data: ALM_tTimeBktData holds one row per grid row of TBLCONTROL.GrdTimeBkt_GrdXml (an
''' amount per time and IR bucket) under the key CatgPurpId, CataID, BrID, PrdID, AsOnDate. The
''' writes return {status, the message XML they were given plus their own message}.
''' </summary>
Public Class DAL_IRTimeALMBucket
    Inherits ALM.DAL.DAL_Screen

    Private Shared ReadOnly KeyCols As String() = {"CatgPurpId", "CataID", "BrID", "PrdID", "AsOnDate"}

    ''' <summary>
    ''' strAuthFlag "Y": the change goes to a checker, so the key's stored rows are only marked
    ''' SendToEdit "Y" (a key with no rows yet gets the grid written unapproved); "R": it was
    ''' rejected, so they are marked Reject "Y"; else the key's rows become those of the grid, with
    ''' the flags that the message carries (strApprove "Y" when approved, which its Approve carries
    ''' too). A grid row takes the key, and the flags and audit stamps that it does not carry, from
    ''' the message's first table.
    ''' </summary>
    Public Function FuncUpdCataData(ByVal strUnqID As String, ByVal strXML As String, ByVal blnAllowOverride As String, ByVal strAuthFlag As String, ByVal strApprove As String) As String()
        Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing, StrErrMsg As String = ""
        objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, ds, StrErrMsg)
        Dim strLang As String = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
        Dim dtParent As DataTable = ds.Tables(0).Clone()
        dtParent.ImportRow(ds.Tables(0).Rows(0))
        Dim drParent As DataRow = dtParent.Rows(0)
        For Each strCol In KeyCols
            If Not dtParent.Columns.Contains(strCol) Then dtParent.Columns.Add(strCol)
            drParent(strCol) = ds.Tables(If(strCol = "CatgPurpId", "FAS_tGLCatgMst", "ALM_tTimeBktData")).Rows(0)(strCol)
        Next
        Dim arrKey() As Object = KeyCols.Select(Function(c) drParent(c)).ToArray()
        Dim blnStored As Boolean = objTxn.FuncExecQuery(strUnqID, "SELECT 1 FROM ALM_tTimeBktData WHERE " & ALM.DAL.DAL_Rows.FnWhere(KeyCols), arrKey).Tables(0).Rows.Count > 0
        If strAuthFlag = "R" OrElse (strAuthFlag = "Y" AndAlso blnStored) Then
            objTxn.FuncExecNonQuery(strUnqID, "UPDATE ALM_tTimeBktData SET " & If(strAuthFlag = "Y", "SendToEdit", "Reject") & " = 'Y' WHERE " & ALM.DAL.DAL_Rows.FnWhere(KeyCols), arrKey)
        Else
            objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM ALM_tTimeBktData WHERE " & ALM.DAL.DAL_Rows.FnWhere(KeyCols), arrKey)
            Dim dsGrid As DataSet = objTTDepr.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0)("GrdTimeBkt_GrdXml"))
            If dsGrid.Tables.Count > 0 Then
                objRows.FnInheritCols(strUnqID, "ALM_tTimeBktData", dsGrid.Tables(0), drParent)
                For Each drGrid As DataRow In dsGrid.Tables(0).Rows
                    objRows.FnInsertRow(strUnqID, "ALM_tTimeBktData", drGrid)
                Next
            End If
        End If
        Return objRows.FnResult("-1", StrErrMsg, "P001", strLang)
    End Function

    ''' <summary>
    ''' "-1" with the key's rows, each with AuthID (the user who approved it) and AuthAddress (empty
    ''' text); "0" when there are none.
    ''' </summary>
    Public Function FuncSelCataData(ByVal strUnqID As String, ByVal strCatgPurpId As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strCataID As String, ByVal strAsOnDate As String) As String()
        Dim ds As DataSet = objTxn.FuncExecQuery(strUnqID, "SELECT TimeBktID, IRBktID, Amount, GrdRecStatus, IFNULL(LstApprvdBy, '') AS AuthID, '' AS AuthAddress FROM ALM_tTimeBktData WHERE " &
                                                 ALM.DAL.DAL_Rows.FnWhere(KeyCols) & " ORDER BY rowid", strCatgPurpId, strCataID, strBrID, strPrdID, strAsOnDate)
        Return {If(ds.Tables(0).Rows.Count > 0, "-1", "0"), objTTDepr.FnDSToXML(ds)}
    End Function

    ''' <summary>
    ''' "-1" with three tables of one row each: the product's PrdDesc, the branch's BrName and the
    ''' category's CatgName, empty text when not found.
    ''' </summary>
    Public Function FnGetDescFld(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strCataID As String) As String()
        Dim ds As New DataSet
        For Each arrDesc In {({"Product", "SELECT IFNULL((SELECT PrdDesc FROM GEN_tPrdMst WHERE PrdID = @0), '') AS PrdDesc", strPrdID}),
                             ({"Branch", "SELECT IFNULL((SELECT BrName FROM GEN_tBrMst WHERE BrID = @0), '') AS BrName", strBrID}),
                             ({"Category", "SELECT IFNULL((SELECT CatgName FROM FAS_tGLCatgMst WHERE CatgId = @0), '') AS CatgName", strCataID})}
            Dim dt As DataTable = objTxn.FuncExecQuery(strUnqID, arrDesc(1), arrDesc(2)).Tables(0).Copy()
            dt.TableName = arrDesc(0)
            ds.Tables.Add(dt)
        Next
        Return {"-1", objTTDepr.FnDSToXML(ds)}
    End Function
End Class
