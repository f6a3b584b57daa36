Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage

Namespace ALM.DAL
''' <summary>
''' Reads and writes a bucket table, one row per bucket keyed by its ID column, and its history
''' table (the table's name + "Hist"), which gets a copy of the row, under its own HDU_PK_ID,
''' before every update or removal. The writes return {status, the message XML they were given
''' plus their own message}; status "-1" is success, "0" failure.
''' </summary>
Public MustInherit Class DAL_BucketEnt
    Private ReadOnly strTable, strKeyCol, strScrCols As String
    Private objTxn As New DAComCon
    Private objXMLMsg As New clsXMLMessage
    Private objTTDepr As New StrManip
    Private objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Private objRows As New DAL_Rows

    ''' <param name="strScreenColumns">The columns that the screen shows, as a select list.</param>
    Protected Sub New(ByVal strTableName As String, ByVal strKeyColumn As String, ByVal strScreenColumns As String)
        strTable = strTableName
        strKeyCol = strKeyColumn
        strScrCols = strScreenColumns
    End Sub

    ''' <summary>
    ''' Inserts the first table's row of the message: the columns it carries that the table has.
    ''' An ID that exists already gives "0".
    ''' </summary>
    Public Function FnInsSlabInfo(ByVal strUnqID As String, ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing, StrErrMsg As String = ""
        objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, StrErrMsg)
        Dim strLang As String = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
        Dim dr As DataRow = ds.Tables(0).Rows(0)
        If FnRowExists(strUnqID, dr(strKeyCol)) Then Return objRows.FnResult("0", StrErrMsg, "V105", strLang, strKeyCol)
        objRows.FnInsertRow(strUnqID, strTable, dr)
        Return objRows.FnResult("-1", StrErrMsg, "P001", strLang)
    End Function

    ''' <summary>
    ''' Copies the stored row into the history table, then writes the columns that the message's
    ''' first row carries; with evOprtnTag "D" it removes the row instead. A row that does not
    ''' approve (Approve other than "Y": MC awaiting a checker, R) writes only its flag and audit
    ''' columns, so the bucket keeps its values until A writes the queued ones. No such row gives "0".
    ''' </summary>
    Public Function FnUPDSlabInfo(ByVal strUnqID As String, ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing, StrErrMsg As String = ""
        objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, StrErrMsg)
        Dim strLang As String = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
        Dim dr As DataRow = ds.Tables(0).Rows(0)
        Dim objID As Object = dr(strKeyCol)
        If Not FnRowExists(strUnqID, objID) Then Return objRows.FnResult("0", StrErrMsg, "V017", strLang)
        Dim strAllCols As String = String.Join(", ", objRows.FnTableCols(strUnqID, strTable))
        objTxn.FuncExecNonQuery(strUnqID, "INSERT INTO " & strTable & "Hist (" & strAllCols & ") SELECT " & strAllCols & " FROM " & strTable & " WHERE " & strKeyCol & " = @0", objID)
        If objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag") = "D" Then
            objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM " & strTable & " WHERE " & strKeyCol & " = @0", objID)
            Return objRows.FnResult("-1", StrErrMsg, "P002", strLang)
        End If
        If Not (dr.Table.Columns.Contains("Approve") AndAlso ("" & dr("Approve")) = "Y") Then
            For Each dc As DataColumn In dr.Table.Columns
                If Not {strKeyCol, "SendToEdit", "Reject", "LstModBy", "LstModDt"}.Contains(dc.ColumnName, StringComparer.OrdinalIgnoreCase) Then dr(dc) = DBNull.Value
            Next
        End If
        objRows.FnUpdateRow(strUnqID, strTable, dr, strKeyCol)
        Return objRows.FnResult("-1", StrErrMsg, "P001", strLang)
    End Function

    ''' <summary>
    ''' The screen columns of the bucket (strHist "N", by ID) or of a history row (strHist "Y", by
    ''' HDU_PK_ID): "-1" with the row, "0" when there is none.
    ''' </summary>
    Public Function Fngetdata(ByVal strUnqID As String, ByVal strHist As String, ByVal strID As String, ByVal strHduPkID As String) As String()
        Dim ds As DataSet
        If strHist = "Y" Then
            ds = objTxn.FuncExecQuery(strUnqID, "SELECT " & strScrCols & " FROM " & strTable & "Hist WHERE HDU_PK_ID = @0", strHduPkID)
        Else
            ds = objTxn.FuncExecQuery(strUnqID, "SELECT " & strScrCols & " FROM " & strTable & " WHERE " & strKeyCol & " = @0", strID)
        End If
        ds.Tables(0).TableName = strTable
        Return {If(ds.Tables(0).Rows.Count > 0, "-1", "0"), objTTDepr.FnDSToXML(ds)}
    End Function

    ''' <summary>
    ''' "-1" with SendToEdit, LstModBy and LstModDt of the bucket (empty text for NULL), "0" when
    ''' there is no such bucket.
    ''' </summary>
    Public Function Func_SAM_sSlabRecdStat(ByVal strUnqID As String, ByVal strID As String) As String()
        Dim ds As DataSet = objTxn.FuncExecQuery(strUnqID, "SELECT IFNULL(SendToEdit, '') AS SendToEdit, IFNULL(LstModBy, '') AS LstModBy, IFNULL(LstModDt, '') AS LstModDt FROM " &
                                                 strTable & " WHERE " & strKeyCol & " = @0", strID)
        Return {If(ds.Tables(0).Rows.Count > 0, "-1", "0"), objTTDepr.FnDSToXML(ds)}
    End Function

    ''' <summary>
    ''' "-1" when the bucket is approved (Approve "Y"), else "0".
    ''' </summary>
    Public Function FnAcctEntApprvdChk(ByVal strUnqID As String, ByVal strID As String, ByVal strPurpose As String) As String
        Return FnFlagSet(strUnqID, strID, strPurpose, "Approve")
    End Function

    ''' <summary>
    ''' "-1" when the bucket was rejected back to its maker (Reject "Y"), else "0".
    ''' </summary>
    Public Function FnAcctEntSendToEditChk(ByVal strUnqID As String, ByVal strID As String, ByVal strPurpose As String) As String
        Return FnFlagSet(strUnqID, strID, strPurpose, "Reject")
    End Function

    Private Function FnFlagSet(ByVal strUnqID As String, ByVal strID As String, ByVal strPurpose As String, ByVal strFlag As String) As String
        Dim ds As DataSet = objTxn.FuncExecQuery(strUnqID, "SELECT 1 FROM " & strTable & " WHERE " & strKeyCol & " = @0 AND Purpose = @1 AND " & strFlag & " = 'Y'", strID, strPurpose)
        Return If(ds.Tables(0).Rows.Count > 0, "-1", "0")
    End Function

    Private Function FnRowExists(ByVal strUnqID As String, ByVal objID As Object) As Boolean
        Return objTxn.FuncExecQuery(strUnqID, "SELECT 1 FROM " & strTable & " WHERE " & strKeyCol & " = @0", objID).Tables(0).Rows.Count > 0
    End Function
End Class
End Namespace
