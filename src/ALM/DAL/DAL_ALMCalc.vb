Imports TTDataAccess.FRW.TTDataAccess

Namespace ALM.DAL
''' <summary>
''' The ALM calculation: sums of the approved ALM data (ALM_tTimeBktData, Approve "Y") of a branch
''' and as-on date per category purpose and bucket. Each run replaces that branch and date's
''' earlier results, inside the caller's transaction, and returns {"-1", the given messages plus
''' the number of result rows}, or {"0", the messages plus one saying that there is no approved
''' data}.
''' </summary>
Public Class DAL_ALMCalc
    Private objTxn As New DAComCon
    Private objRows As New DAL_Rows

    ''' <summary>
    ''' Per category purpose and time bucket, into ALM_tTimeBktRslt.
    ''' </summary>
    Public Function Fn_ALM_sTimeBktCalc(ByVal strUnqID As String, ByVal strBrID As String, ByVal strAsOnDt As String, ByVal StrErrMsg As String) As String()
        Return FnCalc(strUnqID, strBrID, strAsOnDt, StrErrMsg, "ALM_tTimeBktRslt", "TimeBktID")
    End Function

    ''' <summary>
    ''' Per category purpose and IR bucket, into ALM_tIRBktRslt.
    ''' </summary>
    Public Function Fn_ALM_sIRBktCalc(ByVal strUnqID As String, ByVal strBrID As String, ByVal strAsOnDt As String, ByVal StrErrMsg As String) As String()
        Return FnCalc(strUnqID, strBrID, strAsOnDt, StrErrMsg, "ALM_tIRBktRslt", "IRBktID")
    End Function

    ''' <summary>
    ''' Per category purpose, time bucket and IR bucket, into ALM_tIRTimeBktRslt.
    ''' </summary>
    Public Function Fn_ALM_sIRTimeBktCalc(ByVal strUnqID As String, ByVal strBrID As String, ByVal strAsOnDt As String, ByVal StrErrMsg As String) As String()
        Return FnCalc(strUnqID, strBrID, strAsOnDt, StrErrMsg, "ALM_tIRTimeBktRslt", "TimeBktID, IRBktID")
    End Function

    Private Function FnCalc(ByVal strUnqID As String, ByVal strBrID As String, ByVal strAsOnDt As String, ByVal StrErrMsg As String, ByVal strRsltTable As String, ByVal strBuckets As String) As String()
        objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM " & strRsltTable & " WHERE BrID = @0 AND AsOnDate = @1", strBrID, strAsOnDt)
        Dim intRows As Integer = objTxn.FuncExecNonQuery(strUnqID, "INSERT INTO " & strRsltTable & " (BrID, AsOnDate, CatgPurpId, " & strBuckets & ", Amount) SELECT BrID, AsOnDate, CatgPurpId, " &
                                                         strBuckets & ", SUM(Amount) FROM ALM_tTimeBktData WHERE BrID = @0 AND AsOnDate = @1 AND Approve = 'Y' GROUP BY CatgPurpId, " & strBuckets, strBrID, strAsOnDt)
        If intRows = 0 Then Return objRows.FnResult("0", StrErrMsg, "V115", "", strBrID & "|" & strAsOnDt)
        Return objRows.FnResult("-1", StrErrMsg, "P101", "", CStr(intRows))
    End Function
End Class
End Namespace
