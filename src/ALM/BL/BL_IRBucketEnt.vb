Namespace ALM.BL
''' <summary>
''' Validation of the interest-rate bucket screen (ALM_tIRBktEnt).
''' </summary>
Public Class BL_IRBucketEnt
    Inherits BL_BucketEnt

    ''' <summary>
    ''' The limit expressions are the stored percentage columns themselves, so the base class's
    ''' overlap query compares them directly with the parsed limits.
    ''' </summary>
    Public Sub New()
        MyBase.New("ALM_tIRBktEnt", "IRBktID", "LowerLmtPerc", "UpperLmtPerc")
    End Sub

    ''' <summary>
    ''' LowerLmtPerc and UpperLmtPerc numbers from 0 to 100, lower below upper.
    ''' </summary>
    Protected Overrides Function FnLimits(ByVal dr As DataRow, ByVal strLang As String, ByRef StrErrMsg As String, ByRef dblLower As Double, ByRef dblUpper As Double) As Boolean
        ' Both limits are parsed before any early return, so each bad one gets its own V102
        ' message. The limits are compared only when both parse; lower 10 and upper 10 gives V103,
        ' because the lower must be strictly below.
        Dim blnLower As Boolean = FnPercent(FnCell(dr, "LowerLmtPerc"), dblLower)
        If Not blnLower Then StrErrMsg = FnFault(StrErrMsg, "V102", strLang, FnCaption("LowerLmtPerc"))
        Dim blnUpper As Boolean = FnPercent(FnCell(dr, "UpperLmtPerc"), dblUpper)
        If Not blnUpper Then StrErrMsg = FnFault(StrErrMsg, "V102", strLang, FnCaption("UpperLmtPerc"))
        If Not (blnLower AndAlso blnUpper) Then Return False
        If dblLower < dblUpper Then Return True
        StrErrMsg = FnFault(StrErrMsg, "V103", strLang, FnCaption("LowerLmtPerc"), FnCaption("UpperLmtPerc"))
        Return False
    End Function

    ''' <summary>
    ''' Bounds are inclusive: 0 and 100 pass, while -1 and 100.5 fail. Parsing is invariant-culture,
    ''' so "12,5" fails.
    ''' </summary>
    Private Shared Function FnPercent(ByVal strValue As String, ByRef dblValue As Double) As Boolean
        Return FnNumber(strValue, dblValue) AndAlso dblValue >= 0 AndAlso dblValue <= 100
    End Function
End Class
End Namespace
