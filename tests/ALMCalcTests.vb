Imports WELNONO.ALM.OM

''' <summary>
''' The ALM calculation screen, through OM_ALMCalc, on ALM data entered through OM_IRTimeALMBucket.
''' </summary>
Public Class ALMCalcTests
    ''' <summary>
    ''' The menu ID under which every request of this class is made, and so the menu whose requests
    ''' reach OM_ALMCalc.
    ''' </summary>
    Private Const Mnu As String = "ALMCALC"

    ''' <summary>
    ''' xUnit builds a new instance for each Fact, so every test starts on a fresh database that
    ''' already holds the bucket fixtures of IRTimeALMBucketTests.
    ''' </summary>
    Public Sub New()
        FnFreshDatabase()
        IRTimeALMBucketTests.FnAddFixtures()
    End Sub

    ''' <summary>
    ''' Builds a request whose TBLCONTROL carries branch, as-on date and calculation type. The
    ''' defaults are BR01, 2026-12-15 and tag "E"; passing empty strings leaves those cells blank.
    ''' </summary>
    Private Shared Function FnReq(ByVal strType As String, Optional ByVal strBrID As String = "BR01", Optional ByVal strAsOnDt As String = "2026-12-15", Optional ByVal strTag As String = "E") As String
        Return FnRequest(Mnu, strTag, Maker, "<TBLCONTROL><BrID>" & strBrID & "</BrID><AsOnDt>" & strAsOnDt & "</AsOnDt><Type>" & strType &
                         "</Type></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID/></TBLCONTROLDEF><TBLOMTASK/>")
    End Function

    Private Shared Function FnCalc(ByVal strType As String, Optional ByVal strBrID As String = "BR01", Optional ByVal strAsOnDt As String = "2026-12-15") As String()
        Return New OM_ALMCalc().FnSetToDB(FnReq(strType, strBrID, strAsOnDt), False)
    End Function

    ''' <summary>
    ''' Saves three entries with tag "NC". Judging by the sums asserted below, the first value of
    ''' each triple is the time bucket, the second the IR bucket and the third the amount.
    ''' </summary>
    Private Shared Sub FnEnterData()
        Assert.Equal("-1", New OM_IRTimeALMBucket().FnSetToDB(IRTimeALMBucketTests.FnReq("NC", Maker, {({"1", "1", "100"}), ({"2", "1", "250.5"}), ({"1", "2", "50"})}))(0))
    End Sub

    ''' <summary>
    ''' Each row becomes its cells joined by spaces, using the invariant culture so 250.5 keeps its
    ''' dot whatever the machine culture.
    ''' </summary>
    Private Shared Function FnResults(ByVal strSQL As String) As String()
        Return FnQuery(strSQL).Select(Function(r) String.Join(" ", r.Select(Function(c) Convert.ToString(c, Globalization.CultureInfo.InvariantCulture)))).ToArray()
    End Function

    ''' <summary>
    ''' The branch and as-on date are sent blank and come back as BR01 and 2026-12-15.
    ''' </summary>
    <Fact>
    Public Sub InitPage_FillsBranchAndAsOnDateFromSession()
        Dim arrRet As String() = New OM_ALMCalc().FnInitPage(FnReq("", "", ""))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("BR01", FnCell(arrRet(1), "TBLCONTROL", "BrID"))
        Assert.Equal("2026-12-15", FnCell(arrRet(1), "TBLCONTROL", "AsOnDt"))
    End Sub

    ''' <summary>
    ''' For "TB", time bucket 1 gets 100 + 50 = 150 and bucket 2 gets 250.5. A second run gives the
    ''' same rows, not doubled ones, so the results are replaced rather than added to.
    ''' </summary>
    <Fact>
    Public Sub Calculate_SumsTheApprovedDataPerBucket_ASecondRunReplacesTheResults()
        FnEnterData()
        For intRun = 1 To 2
            Dim arrRet As String() = FnCalc("TB")
            Assert.Equal("-1", arrRet(0))
            Assert.Equal({"P101"}, FnMsgIDs(arrRet(1)))
            Assert.Equal({"ASSET 1 150", "ASSET 2 250.5"}, FnResults("SELECT CatgPurpId, TimeBktID, Amount FROM ALM_tTimeBktRslt ORDER BY TimeBktID"))
        Next
        ' For "IRB", the sums group on the second value instead: 100 + 250.5 = 350.5 for IR bucket
        ' 1, and 50 for bucket 2.
        Assert.Equal("-1", FnCalc("IRB")(0))
        Assert.Equal({"ASSET 1 350.5", "ASSET 2 50"}, FnResults("SELECT CatgPurpId, IRBktID, Amount FROM ALM_tIRBktRslt ORDER BY IRBktID"))
        ' For "IRTB", each of the three entries keeps its own (time, IR) pair, hence three result
        ' rows.
        Dim arrIRTB As String() = FnCalc("IRTB")
        Assert.Equal("-1", arrIRTB(0))
        Assert.Contains("3 result rows", XElement.Parse(arrIRTB(1)).Descendants("MSG").Single().Value)
        Assert.Equal({"1 1 100", "1 2 50", "2 1 250.5"}, FnResults("SELECT TimeBktID, IRBktID, Amount FROM ALM_tIRTimeBktRslt ORDER BY TimeBktID, IRBktID"))
    End Sub

    ''' <summary>
    ''' With a checker required, the entered data stays unapproved. The calculation fails with V115,
    ''' and the hand-inserted result row of 99 survives.
    ''' </summary>
    <Fact>
    Public Sub Calculate_WithoutApprovedData_FailsAndKeepsTheEarlierResults()
        FnNeedChecker(IRTimeALMBucketTests.Mnu)
        FnEnterData()
        FnQuery("INSERT INTO ALM_tTimeBktRslt VALUES ('BR01', '2026-12-15', 'ASSET', 1, 99)")
        Dim arrRet As String() = FnCalc("TB")
        Assert.Equal("0", arrRet(0))
        Assert.Equal({"V115"}, FnMsgIDs(arrRet(1)))
        Assert.Equal({"ASSET 1 99"}, FnResults("SELECT CatgPurpId, TimeBktID, Amount FROM ALM_tTimeBktRslt"))
    End Sub

    <Fact>
    Public Sub Calculate_UnknownBranchBadDateOrUnknownTypeFail()
        FnEnterData()
        ' An unknown branch and an unreadable date are each reported (V110, V114) in a single
        ' reply, and nothing is written.
        Dim arrRet As String() = FnCalc("TB", "BR09", "15th")
        Assert.Equal("0", arrRet(0))
        Assert.Equal({"V110", "V114"}, FnMsgIDs(arrRet(1)))
        Assert.Equal({"V101"}, FnMsgIDs(FnCalc("TB", "")(1)))
        Assert.Equal("0", FnCalc("X")(0))
        Assert.Equal("0", FnScalar("SELECT COUNT(*) FROM ALM_tTimeBktRslt"))
    End Sub

    ''' <summary>
    ''' Fetch, delete and the UI event all return the request's Type unchanged.
    ''' </summary>
    <Fact>
    Public Sub FetchDeleteAndUIEventEchoTheRequest_ListItemsComeByPurpose()
        For Each arrRet As String() In {New OM_ALMCalc().FnFetchFrmDB(FnReq("TB")), New OM_ALMCalc().FnDeleteFrmDB(FnReq("TB")), New OM_ALMCalc().FnCallFrmUIEvent(FnReq("TB"), "Type", "Change")}
            Assert.Equal("-1", arrRet(0))
            Assert.Equal("TB", FnCell(arrRet(1), "TBLCONTROL", "Type"))
        Next
        FnQuery("INSERT INTO GEN_tListItem (Purpose, ItemValue, ItemText) VALUES ('ALMTYPE', 'IRTB', 'Time and IR buckets')")
        Assert.Equal("IRTB", XElement.Parse(New OM_ALMCalc().FnRtnListItem("ALMTYPE", FnReq(""))).Element("ListItem").Element("Value").Value)
    End Sub
End Class
