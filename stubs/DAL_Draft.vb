' Stand-in for the framework's draft store (the maker's framework is not to be had).
' Saved drafts of a screen wait in FRW_tDraft, keyed by HDU_PK_ID. Replies are {status, XML}.
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper

Namespace WELNONOFRW.FRW.TTDraft
Public Class DAL_Draft
    Private objTxn As New DAComCon
    Private objTTDepr As New StrManip

    ''' <summary>
    ''' Stores a new draft; element 1 is its HDU_PK_ID.
    ''' </summary>
    Public Function FnInsertDraft(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strScrMVal As String, ByVal strBrID As String, ByVal strDesc As String, ByVal strXML As String, ByVal strUsrID As String, ByVal strDate As String) As String()
        objTxn.FuncExecNonQuery(strUnqID, "INSERT INTO FRW_tDraft (MnuID, ScrMVal, BrID, Description, DraftXML, CrtdBy, CrtdDt) VALUES (@0, @1, @2, @3, @4, @5, @6)",
                                strMnuID, strScrMVal, strBrID, strDesc, strXML, strUsrID, strDate)
        Return {"-1", CStr(objTxn.FuncExecQuery(strUnqID, "SELECT last_insert_rowid()").Tables(0).Rows(0)(0))}
    End Function

    Public Function FnUpdateDraft(ByVal strUnqID As String, ByVal strPKID As String, ByVal strDesc As String, ByVal strXML As String, ByVal strUsrID As String, ByVal strDate As String) As String()
        Dim intRows As Integer = objTxn.FuncExecNonQuery(strUnqID, "UPDATE FRW_tDraft SET Description = @1, DraftXML = @2, LstModBy = @3, LstModDt = @4 WHERE HDU_PK_ID = @0",
                                                         strPKID, strDesc, strXML, strUsrID, strDate)
        Return {If(intRows > 0, "-1", "0"), ""}
    End Function

    ''' <summary>
    ''' "-1" with the draft's row (cell 0 the draft XML); "0" with a table that has no rows.
    ''' </summary>
    Public Function FnGetDraft(ByVal strUnqID As String, ByVal strPKID As String) As String()
        Dim ds As DataSet = objTxn.FuncExecQuery(strUnqID, "SELECT DraftXML, HDU_PK_ID, MnuID, ScrMVal, BrID, Description, CrtdBy, CrtdDt FROM FRW_tDraft WHERE HDU_PK_ID = @0", strPKID)
        Return {If(ds.Tables(0).Rows.Count > 0, "-1", "0"), objTTDepr.FnDSToXML(ds)}
    End Function

    ''' <summary>
    ''' "-1" when the draft was removed, "0" when there was none.
    ''' </summary>
    Public Function FnDeleteDraft(ByVal strUnqID As String, ByVal strPKID As String) As String()
        Dim intRows As Integer = objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM FRW_tDraft WHERE HDU_PK_ID = @0", strPKID)
        Return {If(intRows > 0, "-1", "0"), ""}
    End Function
End Class
End Namespace
