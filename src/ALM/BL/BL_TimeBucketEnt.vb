Namespace ALM.BL
''' <summary>
''' Validation of the time bucket screen (ALM_tTimeBktEnt). A span of years, months and days is
''' measured in days on the 30/360 convention: a month is 30 days, a year 360.
''' </summary>
Public Class BL_TimeBucketEnt
    Inherits BL_BucketEnt

    Public Sub New()
        MyBase.New("ALM_tTimeBktEnt", "TimeBktID", "(LowerLmtYrs * 360 + LowerLmtMns * 30 + LowerLmtDays)", "(UpperLmtYrs * 360 + UpperLmtMns * 30 + UpperLmtDays)")
    End Sub

    ''' <summary>
    ''' The six limits whole numbers of 0 or more; the lower span shorter than the upper one.
    ''' </summary>
    Protected Overrides Function FnLimits(ByVal dr As DataRow, ByVal strLang As String, ByRef StrErrMsg As String, ByRef dblLower As Double, ByRef dblUpper As Double) As Boolean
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
        If Not blnSpans Then Return False
        dblLower = lngSpan(0)
        dblUpper = lngSpan(1)
        If dblLower < dblUpper Then Return True
        StrErrMsg = FnFault(StrErrMsg, "V107", strLang)
        Return False
    End Function
End Class
End Namespace
