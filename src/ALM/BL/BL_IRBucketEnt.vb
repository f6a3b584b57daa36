Namespace ALM.BL
''' <summary>
''' Validation of the interest-rate bucket screen (ALM_tIRBktEnt).
''' </summary>
Public Class BL_IRBucketEnt
    Inherits BL_BucketEnt

    Public Sub New()
        MyBase.New("ALM_tIRBktEnt", "IRBktID")
    End Sub

    ''' <summary>
    ''' Purpose given; LowerLmtPerc and UpperLmtPerc numbers from 0 to 100, lower below upper; the
    ''' range [lower, upper) overlaps no other bucket of the same Purpose (on a modify, MC, the
    ''' bucket's own stored row is not another one).
    ''' </summary>
    Public Overrides Function FnRecordValdtion(ByVal strUnqID As String, ByVal XMLStr As String) As String()
        Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing, StrErrMsg As String = ""
        objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, StrErrMsg, ScrXmlSchema)
        Dim strLang As String = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
        Dim strMsgsIn As String = StrErrMsg
        Dim dr As DataRow = ds.Tables(strTable).Rows(0)
        Dim strPurpose As String = FnCell(dr, "Purpose")
        If strPurpose = "" Then StrErrMsg = FnFault(StrErrMsg, "V101", strLang, FnCaption("Purpose"))
        Dim dblLower, dblUpper As Double
        Dim blnLower As Boolean = FnPercent(FnCell(dr, "LowerLmtPerc"), dblLower)
        If Not blnLower Then StrErrMsg = FnFault(StrErrMsg, "V102", strLang, FnCaption("LowerLmtPerc"))
        Dim blnUpper As Boolean = FnPercent(FnCell(dr, "UpperLmtPerc"), dblUpper)
        If Not blnUpper Then StrErrMsg = FnFault(StrErrMsg, "V102", strLang, FnCaption("UpperLmtPerc"))
        If blnLower AndAlso blnUpper Then
            If dblLower >= dblUpper Then
                StrErrMsg = FnFault(StrErrMsg, "V103", strLang, FnCaption("LowerLmtPerc"), FnCaption("UpperLmtPerc"))
            ElseIf strPurpose <> "" Then
                Dim dtOverlap As DataTable = objTxn.FuncExecQuery(strUnqID, "SELECT IRBktID FROM ALM_tIRBktEnt WHERE Purpose = @0 AND IRBktID <> @1 AND LowerLmtPerc < @3 AND @2 < UpperLmtPerc",
                                                                  strPurpose, FnOwnID(ColnEntVar, dr), dblLower, dblUpper).Tables(0)
                For Each drOverlap As DataRow In dtOverlap.Rows
                    StrErrMsg = FnFault(StrErrMsg, "V104", strLang, CStr(drOverlap(0)))
                Next
            End If
        End If
        If StrErrMsg <> strMsgsIn Then Return {"0", objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)}
        Return {"-1", XMLStr}
    End Function

    Private Shared Function FnPercent(ByVal strValue As String, ByRef dblValue As Double) As Boolean
        Return FnNumber(strValue, dblValue) AndAlso dblValue >= 0 AndAlso dblValue <= 100
    End Function
End Class
End Namespace
