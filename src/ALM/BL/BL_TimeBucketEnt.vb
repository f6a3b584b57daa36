Namespace ALM.BL
''' <summary>
''' Validation of the time bucket screen (ALM_tTimeBktEnt). A span of years, months and days is
''' measured in days on the 30/360 convention: a month is 30 days, a year 360.
''' </summary>
Public Class BL_TimeBucketEnt
    Inherits BL_BucketEnt

    Private Const LowerSpan As String = "(LowerLmtYrs * 360 + LowerLmtMns * 30 + LowerLmtDays)"
    Private Const UpperSpan As String = "(UpperLmtYrs * 360 + UpperLmtMns * 30 + UpperLmtDays)"

    Public Sub New()
        MyBase.New("ALM_tTimeBktEnt", "TimeBktID")
    End Sub

    ''' <summary>
    ''' Purpose given; the six limits whole numbers of 0 or more; the lower span shorter than the
    ''' upper one; the span [lower, upper) overlaps no other bucket of the same Purpose (on a
    ''' modify, MC, the bucket's own stored row is not another one).
    ''' </summary>
    Public Overrides Function FnRecordValdtion(ByVal strUnqID As String, ByVal XMLStr As String) As String()
        Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing, StrErrMsg As String = ""
        objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, StrErrMsg, ScrXmlSchema)
        Dim strLang As String = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
        Dim strMsgsIn As String = StrErrMsg
        Dim dr As DataRow = ds.Tables(strTable).Rows(0)
        Dim strPurpose As String = FnCell(dr, "Purpose")
        If strPurpose = "" Then StrErrMsg = FnFault(StrErrMsg, "V101", strLang, FnCaption("Purpose"))
        Dim lngSpan(1) As Long
        Dim blnSpans As Boolean = True
        For Each strLimit In {"Lower", "Upper"}
            For Each strPart In {"LmtYrs", "LmtMns", "LmtDays"}
                Dim lngPart As Long
                If Long.TryParse(FnCell(dr, strLimit & strPart), Globalization.NumberStyles.None, Globalization.CultureInfo.InvariantCulture, lngPart) Then
                    lngSpan(If(strLimit = "Lower", 0, 1)) += lngPart * If(strPart = "LmtYrs", 360, If(strPart = "LmtMns", 30, 1))
                Else
                    StrErrMsg = FnFault(StrErrMsg, "V106", strLang, FnCaption(strLimit & strPart))
                    blnSpans = False
                End If
            Next
        Next
        If blnSpans Then
            If lngSpan(0) >= lngSpan(1) Then
                StrErrMsg = FnFault(StrErrMsg, "V107", strLang)
            ElseIf strPurpose <> "" Then
                Dim dtOverlap As DataTable = objTxn.FuncExecQuery(strUnqID, "SELECT TimeBktID FROM ALM_tTimeBktEnt WHERE Purpose = @0 AND TimeBktID <> @1 AND " &
                                                                  LowerSpan & " < @3 AND @2 < " & UpperSpan, strPurpose, FnOwnID(ColnEntVar, dr), lngSpan(0), lngSpan(1)).Tables(0)
                For Each drOverlap As DataRow In dtOverlap.Rows
                    StrErrMsg = FnFault(StrErrMsg, "V104", strLang, CStr(drOverlap(0)))
                Next
            End If
        End If
        If StrErrMsg <> strMsgsIn Then Return {"0", objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)}
        Return {"-1", XMLStr}
    End Function
End Class
End Namespace
