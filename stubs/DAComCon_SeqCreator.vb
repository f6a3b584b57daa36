' Stand-in for the framework's sequence generator (the maker's framework is not to be had).
' One numbered sequence per purpose and location (brID) in the table FRW_tSeqGen. CurVal is the
' last number reserved; the numbers above it are free. A sequence that does not exist yet starts
' at 1 and is stored when its first number is reserved. Replies are DataSet XML of one row.
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper

Namespace WELNONOFRW.FRW.TTSeqCreator
Public Class DAComCon_SeqCreator
    Private objTxn As New DAComCon
    Private objTTDepr As New StrManip

    Public Function GetNextValue(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String) As String
        Return GetNextValue(strUnqID, strPurpose, "", "", strBrID)
    End Function

    ''' <summary>
    ''' The next free number, not reserved: a row with Value (prefix, number, suffix) and ErrMsg.
    ''' </summary>
    Public Function GetNextValue(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strPrefix As String, ByVal strSuffix As String, ByVal strBrID As String) As String
        Dim dr As DataRow = FnSequence(strUnqID, strPurpose, strBrID, False)
        Dim lngNext As Long = CLng(dr("CurVal")) + CLng(dr("IncrBy"))
        Dim strErr As String = If(CLng(dr("MaxVal")) > 0 AndAlso lngNext > CLng(dr("MaxVal")), "Sequence " & strPurpose & " has passed its maximum " & CStr(dr("MaxVal")), "")
        Return FnRow("Value", strPrefix & lngNext & strSuffix, "ErrMsg", strErr)
    End Function

    ''' <summary>
    ''' Reserves strValue when it is still free (Changed "0"); else reserves the next free number
    ''' (Changed "1", Value that number).
    ''' </summary>
    Public Function SetNextValue(ByVal strUnqID As String, ByVal strValue As String, ByVal strPurpose As String, ByVal strErrMsg As String, ByVal strBrID As String) As String
        Dim dr As DataRow = FnSequence(strUnqID, strPurpose, strBrID, True)
        Dim strPrefix As String = "" & dr("Prefix"), strSuffix As String = "" & dr("Suffix")
        Dim strNum As String = "" & strValue
        If strPrefix <> "" AndAlso strNum.StartsWith(strPrefix) Then strNum = strNum.Substring(strPrefix.Length)
        If strSuffix <> "" AndAlso strNum.EndsWith(strSuffix) Then strNum = strNum.Substring(0, strNum.Length - strSuffix.Length)
        Dim lngValue As Long
        Dim strChanged As String = "0"
        If Not Long.TryParse(strNum, lngValue) OrElse lngValue <= CLng(dr("CurVal")) Then
            lngValue = CLng(dr("CurVal")) + CLng(dr("IncrBy"))
            strValue = strPrefix & lngValue & strSuffix
            strChanged = "1"
        End If
        objTxn.FuncExecNonQuery(strUnqID, "UPDATE FRW_tSeqGen SET CurVal = @2 WHERE Purpose = @0 AND BrID = @1", strPurpose, "" & strBrID, lngValue)
        Return FnRow("Value", strValue, "Changed", strChanged)
    End Function

    ''' <summary>
    ''' A row with the current value; no table when the sequence does not exist.
    ''' </summary>
    Public Function GetCurrentValue(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String) As String
        Dim ds As DataSet = objTxn.FuncExecQuery(strUnqID, "SELECT Prefix || CurVal || Suffix AS Value FROM FRW_tSeqGen WHERE Purpose = @0 AND BrID = @1", strPurpose, "" & strBrID)
        If ds.Tables(0).Rows.Count = 0 Then ds.Tables.Clear()
        Return objTTDepr.FnDSToXML(ds)
    End Function

    ''' <summary>
    ''' Creates (or resets) the sequence so that its first number is intStart; returns 1. The two
    ''' text and two number options after the location are passed empty and zero by the callers
    ''' and not used here.
    ''' </summary>
    Public Function InitializeSeqProperties(ByVal strUnqID As String, ByVal strPurpose As String, ByVal intStart As Long, ByVal intIncr As Long, ByVal intMax As Long, ByVal strPrefix As String, ByVal strSuffix As String, ByVal strOpt1 As String, ByVal strOpt2 As String, ByVal strBrID As String, ByVal intOpt1 As Integer, ByVal intOpt2 As Integer) As Integer
        objTxn.FuncExecNonQuery(strUnqID, "INSERT OR REPLACE INTO FRW_tSeqGen (Purpose, BrID, CurVal, IncrBy, MaxVal, Prefix, Suffix) VALUES (@0, @1, @2, @3, @4, @5, @6)",
                                strPurpose, "" & strBrID, intStart - intIncr, intIncr, intMax, "" & strPrefix, "" & strSuffix)
        Return 1
    End Function

    ''' <summary>
    ''' The sequence's row; one not stored yet reads as new, and is stored first with blnCreate.
    ''' </summary>
    Private Function FnSequence(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String, ByVal blnCreate As Boolean) As DataRow
        If blnCreate Then objTxn.FuncExecNonQuery(strUnqID, "INSERT OR IGNORE INTO FRW_tSeqGen (Purpose, BrID) VALUES (@0, @1)", strPurpose, "" & strBrID)
        Dim dt As DataTable = objTxn.FuncExecQuery(strUnqID, "SELECT CurVal, IncrBy, MaxVal, Prefix, Suffix FROM FRW_tSeqGen WHERE Purpose = @0 AND BrID = @1", strPurpose, "" & strBrID).Tables(0)
        If dt.Rows.Count = 0 Then dt.Rows.Add("0", "1", "0", "", "")
        Return dt.Rows(0)
    End Function

    Private Function FnRow(ByVal strCol1 As String, ByVal strVal1 As String, ByVal strCol2 As String, ByVal strVal2 As String) As String
        Dim dt As New DataTable("SEQ")
        dt.Columns.Add(strCol1)
        dt.Columns.Add(strCol2)
        dt.Rows.Add(strVal1, strVal2)
        Dim ds As New DataSet
        ds.Tables.Add(dt)
        Return objTTDepr.FnDSToXML(ds)
    End Function
End Class
End Namespace
