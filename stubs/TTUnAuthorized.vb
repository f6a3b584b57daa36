' Stand-in for the framework's approval queue (the maker's framework is not to be had).
' Changes awaiting a checker wait in FRW_tUnAuth, keyed by HDU_PK_ID, menu, record key (strScrMVal)
' and branch, with the screen XML, maker and dates. FRW_tMnuApprv lists the menus that need a
' checker and how many approvals complete a change. Replies are {status, DataSet XML}.
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper

Namespace WELNONOFRW.FRW.TTUnAuthorized
Public Class TTUnAuthorized
    Private Const Entry As String = "SELECT ScrXML, HDU_PK_ID, MnuID, ScrMVal, BrID, Description, CrtdBy, CrtdDt, LstModBy, LstModDt FROM FRW_tUnAuth "
    Private objTxn As New DAComCon
    Private objTTDepr As New StrManip

    ''' <summary>
    ''' Nothing to prepare: every call works on the connection registered under its key.
    ''' </summary>
    Public Sub FuncInitComp()
    End Sub

    ''' <summary>
    ''' "-1" when the menu needs a checker, "0" when it does not.
    ''' </summary>
    Public Function FnChkApprv(ByVal strUnqID As String, ByVal strMnuID As String) As String()
        Dim ds As DataSet = objTxn.FuncExecQuery(strUnqID, "SELECT ApprvReqd FROM FRW_tMnuApprv WHERE MnuID = @0 AND ApprvReqd > 0", strMnuID)
        Return {If(ds.Tables(0).Rows.Count > 0, "-1", "0"), objTTDepr.FnDSToXML(ds)}
    End Function

    ''' <summary>
    ''' Queues a change; element 1 is its HDU_PK_ID.
    ''' </summary>
    Public Function FnInsertUnAuth(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strScrMVal As String, ByVal strBrID As String, ByVal strDesc As String, ByVal strUsrID As String, ByVal strDate As String, ByVal strXML As String) As String()
        objTxn.FuncExecNonQuery(strUnqID, "INSERT INTO FRW_tUnAuth (MnuID, ScrMVal, BrID, Description, ScrXML, CrtdBy, CrtdDt) VALUES (@0, @1, @2, @3, @4, @5, @6)",
                                strMnuID, strScrMVal, strBrID, strDesc, strXML, strUsrID, strDate)
        Return {"-1", CStr(objTxn.FuncExecQuery(strUnqID, "SELECT last_insert_rowid()").Tables(0).Rows(0)(0))}
    End Function

    ''' <summary>
    ''' Replaces the queued change of the record; its approvals so far start over.
    ''' </summary>
    Public Function FnUpdateUnAuth(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strScrMVal As String, ByVal strBrID As String, ByVal strDesc As String, ByVal strXML As String, ByVal strModBy As String, ByVal strModDt As String) As String()
        Dim intRows As Integer = objTxn.FuncExecNonQuery(strUnqID, "UPDATE FRW_tUnAuth SET Description = @3, ScrXML = @4, LstModBy = @5, LstModDt = @6, ApprvCnt = 0 WHERE MnuID = @0 AND ScrMVal = @1 AND BrID = @2",
                                                         strMnuID, strScrMVal, strBrID, strDesc, strXML, strModBy, strModDt)
        Return {If(intRows > 0, "-1", "0"), ""}
    End Function

    ''' <summary>
    ''' "-1" with the queued entries of the record (cell 0 the screen XML), "0" when none.
    ''' </summary>
    Public Function FnFetchFrmUnAuth(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strScrMVal As String, ByVal strBrID As String) As String()
        Return FnRows(objTxn.FuncExecQuery(strUnqID, Entry & "WHERE MnuID = @0 AND ScrMVal = @1 AND BrID = @2", strMnuID, strScrMVal, strBrID))
    End Function

    ''' <summary>
    ''' As FnFetchFrmUnAuth, for the one entry with that HDU_PK_ID.
    ''' </summary>
    Public Function FnGETUnAuth(ByVal strUnqID As String, ByVal strPKID As String) As String()
        Return FnRows(objTxn.FuncExecQuery(strUnqID, Entry & "WHERE HDU_PK_ID = @0", strPKID))
    End Function

    ''' <summary>
    ''' Records an approval of the record's queued change. "1": this approval completes it, with one
    ''' row (cell 0 the screen XML, then LstApprvdBy, LstApprvdDt); "2": recorded, more approvals
    ''' are needed; "3": no entry; "4": the approver made the change; "5": the entry belongs to
    ''' another branch.
    ''' </summary>
    Public Function FnApprove(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strScrMVal As String, ByVal strBrID As String, ByVal strUsrID As String, ByVal strDate As String) As String()
        Dim dt As DataTable = objTxn.FuncExecQuery(strUnqID, "SELECT ScrXML, HDU_PK_ID, BrID, CrtdBy, LstModBy, ApprvCnt + 1 AS ApprvCnt, " &
                                                   "IFNULL((SELECT ApprvReqd FROM FRW_tMnuApprv M WHERE M.MnuID = U.MnuID), 1) AS ApprvReqd " &
                                                   "FROM FRW_tUnAuth U WHERE MnuID = @0 AND ScrMVal = @1", strMnuID, strScrMVal).Tables(0)
        If dt.Rows.Count = 0 Then Return {"3", ""}
        Dim dr As DataRow = dt.Rows(0)
        If ("" & dr("BrID")) <> strBrID Then Return {"5", ""}
        If strUsrID = ("" & dr("CrtdBy")) OrElse strUsrID = ("" & dr("LstModBy")) Then Return {"4", ""}
        If CInt(dr("ApprvCnt")) < CInt(dr("ApprvReqd")) Then
            objTxn.FuncExecNonQuery(strUnqID, "UPDATE FRW_tUnAuth SET ApprvCnt = @1, LstApprvdBy = @2, LstApprvdDt = @3 WHERE HDU_PK_ID = @0", dr("HDU_PK_ID"), dr("ApprvCnt"), strUsrID, strDate)
            Return {"2", ""}
        End If
        Dim dtRet As New DataTable("UNAUTH")
        dtRet.Columns.Add("ScrXML")
        dtRet.Columns.Add("LstApprvdBy")
        dtRet.Columns.Add("LstApprvdDt")
        dtRet.Rows.Add(dr("ScrXML"), strUsrID, strDate)
        Dim ds As New DataSet
        ds.Tables.Add(dtRet)
        Return {"1", objTTDepr.FnDSToXML(ds)}
    End Function

    ''' <summary>
    ''' "-1": the record's queued change is rejected and removed; "0": there is none.
    ''' </summary>
    Public Function FnReject(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strScrMVal As String, ByVal strBrID As String) As String()
        Return FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strBrID)
    End Function

    Public Function FnDeleteUnAuth(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strScrMVal As String, ByVal strBrID As String) As String()
        Dim intRows As Integer = objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM FRW_tUnAuth WHERE MnuID = @0 AND ScrMVal = @1 AND BrID = @2", strMnuID, strScrMVal, strBrID)
        Return {If(intRows > 0, "-1", "0"), ""}
    End Function

    ''' <summary>
    ''' Removes every queued change of the record, in any branch; "-1" also when there was none.
    ''' The language is not needed, since nothing here reports a message.
    ''' </summary>
    Public Function FnDelUnAuthRecs(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strScrMVal As String, ByVal strLang As String) As String()
        objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM FRW_tUnAuth WHERE MnuID = @0 AND ScrMVal = @1", strMnuID, strScrMVal)
        Return {"-1", ""}
    End Function

    Private Function FnRows(ByVal ds As DataSet) As String()
        Return {If(ds.Tables(0).Rows.Count > 0, "-1", "0"), objTTDepr.FnDSToXML(ds)}
    End Function
End Class
End Namespace
