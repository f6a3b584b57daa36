Imports WELNONO.ALM.OM

''' <summary>
''' The time bucket screen, through OM_TimeBucketEnt. The shared jobs give a bucket in whole years.
''' </summary>
Public Class TimeBucketTests
    Inherits BucketScreenTests

    ''' <summary>
    ''' The table, key column, upper-limit column and sequence purpose below are the values the
    ''' shared bucket-screen tests run against.
    ''' </summary>
    Protected Overrides ReadOnly Property Mnu As String = "ALMTIMEBKT"
    Protected Overrides ReadOnly Property Tbl As String = "ALM_tTimeBktEnt"
    Protected Overrides ReadOnly Property KeyCol As String = "TimeBktID"
    Protected Overrides ReadOnly Property UpperCol As String = "UpperLmtYrs"
    Protected Overrides ReadOnly Property SeqPurpose As String = "TIMEBKT"

    Protected Overrides Function FnNewOM() As Object
        Return New OM_TimeBucketEnt()
    End Function

    ''' <summary>
    ''' The shared jobs only pass whole years, so months and days are fixed at zero on both limits.
    ''' </summary>
    Protected Overrides Function FnBucket(ByVal strID As String, ByVal strLower As String, ByVal strUpper As String, ByVal strPurpose As String) As String
        Return FnSpans(strID, strPurpose, {strLower, "0", "0"}, {strUpper, "0", "0"})
    End Function

    ''' <summary>
    ''' Each array is read as years, months, days at indexes 0, 1 and 2; the values go into the XML
    ''' without escaping.
    ''' </summary>
    Private Shared Function FnSpans(ByVal strID As String, ByVal strPurpose As String, ByVal arrLower() As String, ByVal arrUpper() As String) As String
        Return "<ALM_tTimeBktEnt><TimeBktID>" & strID & "</TimeBktID><Purpose>" & strPurpose & "</Purpose><LowerLmtYrs>" & arrLower(0) & "</LowerLmtYrs><LowerLmtMns>" &
               arrLower(1) & "</LowerLmtMns><LowerLmtDays>" & arrLower(2) & "</LowerLmtDays><UpperLmtYrs>" & arrUpper(0) & "</UpperLmtYrs><UpperLmtMns>" & arrUpper(1) &
               "</UpperLmtMns><UpperLmtDays>" & arrUpper(2) & "</UpperLmtDays><Description/></ALM_tTimeBktEnt>"
    End Function

    ''' <summary>
    ''' Saves one record as a new entry by the maker, adding the control sections the request
    ''' expects; element 0 of the result is the status and element 1 holds the messages.
    ''' </summary>
    Private Function FnSaveSpans(ByVal strID As String, ByVal arrLower() As String, ByVal arrUpper() As String, Optional ByVal strPurpose As String = "DEP") As String()
        Return New OM_TimeBucketEnt().FnSetToDB(FnRequest(Mnu, "NC", Maker, FnSpans(strID, strPurpose, arrLower, arrUpper) &
                                                           "<TBLCONTROL><OprBrID/></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID/></TBLCONTROLDEF><TBLOMTASK/>"), False)
    End Function

    Protected Overrides Function FnDescription(ByVal strLower As String, ByVal strUpper As String) As String
        Return strLower & " - " & strUpper & " Years"
    End Function

    <Fact>
    Public Sub SaveNew_DescribesTheSpansInTheQueue()
        FnNeedChecker(Mnu)
        Assert.Equal("-1", FnSaveSpans("1", {"1", "6", "0"}, {"2", "0", "15"})(0))
        ' The lower limit of 1 year 6 months and the upper limit of 2 years 15 days are expected
        ' to read as this text in the queue.
        Assert.Equal("1, 6 - 2 Years, 15 Days", FnScalar("SELECT Description FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub InvalidRecord_GivesOneMessagePerFault_SpansCountThirtyDayMonthsAndWritesNothing()
        ' Status "0" marks a rejected save: the empty purpose, the month "x" and the -1 day give
        ' three messages.
        Dim arrRet As String() = FnSaveSpans("1", {"0", "x", "0"}, {"1", "0", "-1"}, "")
        Assert.Equal("0", arrRet(0))
        Assert.Equal({"V101", "V106", "V106"}, FnMsgIDs(arrRet(1)))
        ' Twelve thirty-day months make 360 days, which the test expects to fall below a 1-year
        ' lower limit.
        Assert.Equal({"V107"}, FnMsgIDs(FnSaveSpans("1", {"1", "0", "0"}, {"0", "12", "0"})(1)))
        Assert.Equal("0", FnScalar("SELECT COUNT(*) FROM ALM_tTimeBktEnt"))

        Assert.Equal("-1", FnSaveSpans("1", {"0", "0", "0"}, {"0", "6", "0"})(0))
        ' The first bucket ends at 6 months, which is 180 days, so a lower limit of 175 days
        ' overlaps it and 180 days is accepted.
        Assert.Equal({"V104"}, FnMsgIDs(FnSaveSpans("2", {"0", "0", "175"}, {"1", "0", "0"})(1)))
        Assert.Equal("-1", FnSaveSpans("2", {"0", "0", "180"}, {"1", "0", "0"})(0))
    End Sub
End Class
