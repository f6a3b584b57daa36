''' <summary>
''' The ALM data screen, through OM_IRTimeALMBucket. Each test starts with approved time buckets
''' 1-2 and IR buckets 1-2, branch BR01, product SAV and category ASSET/C1.
''' </summary>
Public Class IRTimeALMBucketTests
    ''' <summary>
    ''' Menu ID used both as FnReq's default strMnu and by FnNeedChecker in these tests.
    ''' </summary>
    Friend Const Mnu As String = "ALMTBKTDATA"
    ''' <summary>
    ''' Header table of the reply, holding the key and the descriptions DBrID, DPrdID and DCataID.
    ''' </summary>
    Private Const Hdr As String = "ALM_tTimeBktData"
    ''' <summary>
    ''' Grid rows given as TimeBktID, IRBktID and Amount. Both rows use IR bucket 1 and differ in
    ''' time bucket, so saving both stores two rows ordered 1, 2.
    ''' </summary>
    Private Shared ReadOnly Row1() As String = {"1", "1", "100"}
    Private Shared ReadOnly Row2() As String = {"2", "1", "250.5"}

    Public Sub New()
        ' Each test gets a new database with the fixture rows added after it.
        FnFreshDatabase()
        FnAddFixtures()
    End Sub

    Friend Shared Sub FnAddFixtures()
        For Each intID In {1, 2}
            ' Buckets 1 and 2 span from their ID to ID + 1, so bucket 2 covers 2 to 3, and all
            ' four rows are approved.
            FnQuery("INSERT INTO ALM_tTimeBktEnt (TimeBktID, Purpose, LowerLmtYrs, LowerLmtMns, LowerLmtDays, UpperLmtYrs, UpperLmtMns, UpperLmtDays, Approve) VALUES (@0, 'DEP', @0, 0, 0, @0 + 1, 0, 0, 'Y')", intID)
            FnQuery("INSERT INTO ALM_tIRBktEnt (IRBktID, Purpose, LowerLmtPerc, UpperLmtPerc, Approve) VALUES (@0, 'DEP', @0, @0 + 1, 'Y')", intID)
        Next
        ' Time bucket 3 is stored unapproved, and the invalid-grid test refers to it.
        FnQuery("INSERT INTO ALM_tTimeBktEnt (TimeBktID, Purpose, LowerLmtYrs, LowerLmtMns, LowerLmtDays, UpperLmtYrs, UpperLmtMns, UpperLmtDays, Approve) VALUES (3, 'DEP', 5, 0, 0, 6, 0, 0, 'N')")
        ' These rows supply the descriptions Main branch, Savings and Loans that the fetch tests
        ' expect.
        FnQuery("INSERT INTO GEN_tBrMst VALUES ('BR01', 'Main branch')")
        FnQuery("INSERT INTO GEN_tPrdMst VALUES ('SAV', 'Savings')")
        FnQuery("INSERT INTO FAS_tGLCatgMst (CatgPurpId, CatgId, CatgName, Approve) VALUES ('ASSET', 'C1', 'Loans', 'Y')")
    End Sub

    Friend Shared Function FnReq(ByVal strTag As String, ByVal strUser As String, ByVal arrRows()() As String, Optional ByVal strHduPkID As String = "",
                                 Optional ByVal strBrID As String = "BR01", Optional ByVal strPurp As String = "ASSET", Optional ByVal strMnu As String = Mnu) As String
        ' Builds the request: the category purpose, a header keyed by C1, strBrID and SAV with
        ' empty description fields, and one ITEMDET per row marked N. strBrID changes only the
        ' header BrId, since FnRequest still sends session branch BR01.
        Return FnRequest(strMnu, strTag, strUser, "<FAS_tGLCatgMst><CatgPurpId>" & strPurp & "</CatgPurpId></FAS_tGLCatgMst><ALM_tTimeBktData><CataID>C1</CataID><BrId>" & strBrID &
                         "</BrId><PrdId>SAV</PrdId><AsOnDate>2026-12-15</AsOnDate><DBrID/><DPrdID/><DCataID/></ALM_tTimeBktData><TBLCONTROL><oprtnBranch/><GrdTimeBkt_GrdXml><NewDataSet>" &
                         String.Concat(arrRows.Select(Function(r) "<ITEMDET TimeBktID=""" & r(0) & """ IRBktID=""" & r(1) & """ Amount=""" & r(2) & """ GrdRecStatus=""N"" />")) &
                         "</NewDataSet></GrdTimeBkt_GrdXml><GrdTimeBkt_DelRows/></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>" & strHduPkID & "</HDU_PK_ID></TBLCONTROLDEF><TBLOMTASK/>")
    End Function

    Private Shared Function FnSave(ByVal strTag As String, ByVal strUser As String, ByVal arrRows()() As String, Optional ByVal strHduPkID As String = "") As String()
        ' Sends the rows to FnSetToDB and returns the status and reply XML.
        Return New OM_IRTimeALMBucket().FnSetToDB(FnReq(strTag, strUser, arrRows, strHduPkID))
    End Function

    Private Shared Function FnFetch(ByVal strTag As String, Optional ByVal strHduPkID As String = "", Optional ByVal strBrID As String = "BR01", Optional ByVal strPurp As String = "ASSET") As String()
        ' Fetches always go out as Maker with no grid rows, so only the tag, key, branch and
        ' purpose steer the result.
        Return New OM_IRTimeALMBucket().FnFetchFrmDB(FnReq(strTag, Maker, {}, strHduPkID, strBrID, strPurp))
    End Function

    Private Shared Function FnGrid(ByVal strReply As String, Optional ByVal strCol As String = "Amount") As String()
        ' Reads one grid column from the reply, trying the attribute first and the child element
        ' second.
        Return XElement.Parse(FnCell(strReply, "TBLCONTROL", "GrdTimeBkt_GrdXml")).Elements().Select(Function(r) If(r.Attribute(strCol)?.Value, r.Element(strCol)?.Value)).ToArray()
    End Function

    Private Shared Function FnStored(Optional ByVal strCol As String = "Amount") As String()
        ' Reads a stored column ordered by TimeBktID. The invariant culture keeps amounts such as
        ' 250.5 written with a dot on any machine.
        Return FnQuery("SELECT " & strCol & " FROM ALM_tTimeBktData ORDER BY TimeBktID").Select(Function(r) Convert.ToString(r(0), Globalization.CultureInfo.InvariantCulture)).ToArray()
    End Function

    <Fact>
    Public Sub InitPage_FillsBothBranchesFromSession_ListItemsComeByPurpose()
        ' BrId is sent empty, so the header BrId is filled from the session branch along with
        ' oprtnBranch.
        Dim arrRet As String() = New OM_IRTimeALMBucket().FnInitPage(FnReq("N", Maker, {}, strBrID:=""))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("BR01", FnCell(arrRet(1), "TBLCONTROL", "oprtnBranch"))
        Assert.Equal("BR01", FnCell(arrRet(1), Hdr, "BrId"))
        FnQuery("INSERT INTO GEN_tListItem (Purpose, ItemValue, ItemText) VALUES ('PRD', 'SAV', 'Savings')")
        Assert.Equal("SAV", XElement.Parse(New OM_IRTimeALMBucket().FnRtnListItem("PRD", FnReq("", Maker, {}))).Element("ListItem").Element("Value").Value)
    End Sub

    <Fact>
    Public Sub FetchNewKey_GivesTheDescriptions_AnUnknownOrMissingKeyPartGivesMessages()
        ' With every key part known, the fetch fills the three descriptions.
        Dim arrRet As String() = FnFetch("N")
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("Main branch", FnCell(arrRet(1), Hdr, "DBrID"))
        Assert.Equal("Savings", FnCell(arrRet(1), Hdr, "DPrdID"))
        Assert.Equal("Loans", FnCell(arrRet(1), Hdr, "DCataID"))

        ' The unknown branch BR09 gives status "0" and V110. An empty purpose gives V101 and V110
        ' together.
        arrRet = FnFetch("M", strBrID:="BR09")
        Assert.Equal("0", arrRet(0))
        Assert.Equal({"V110"}, FnMsgIDs(arrRet(1)))
        Assert.Equal({"V101", "V110"}, FnMsgIDs(FnFetch("N", strPurp:="")(1)))
    End Sub

    <Fact>
    Public Sub FetchModify_LoadsTheStoredRows_OrTheQueuedCopyWhenAChangeWaits()
        ' Without a checker, both rows are stored, and a modify fetch shows them.
        FnSave("NC", Maker, {Row1, Row2})
        Dim arrRet As String() = FnFetch("M")
        Assert.Equal("-1", arrRet(0))
        Assert.Equal({"100", "250.5"}, FnGrid(arrRet(1)))
        Assert.Equal("Loans", FnCell(arrRet(1), Hdr, "DCataID"))

        ' Once a checker is needed, the MC save is queued, and the modify fetch shows the queued
        ' single row as awaiting approval.
        FnNeedChecker(Mnu)
        FnSave("MC", Maker, {Row1})
        arrRet = FnFetch("M")
        Assert.Equal({"100"}, FnGrid(arrRet(1)))
        Assert.Equal("Awaiting approval", FnEntity(arrRet(1), "evRecStatus"))
    End Sub

    <Fact>
    Public Sub FetchView_ShowsTheStoredRows_NoneGivesP019()
        ' Before any save, the view fails with P019.
        Dim arrRet As String() = FnFetch("V")
        Assert.Equal("0", arrRet(0))
        Assert.Equal({"P019"}, FnMsgIDs(arrRet(1)))
        FnSave("NC", Maker, {Row1})
        arrRet = FnFetch("V")
        Assert.Equal("-1", arrRet(0))
        Assert.Equal({"100"}, FnGrid(arrRet(1)))
        Assert.Equal("Main branch", FnCell(arrRet(1), Hdr, "DBrID"))
    End Sub

    <Fact>
    Public Sub FetchDraftAndQueuedChange_ByHduPkID()
        FnSave("NF", Maker, {Row2})
        ' The draft saved by NF is found by the G fetch through its HDU_PK_ID.
        Assert.Equal({"250.5"}, FnGrid(FnFetch("G", FnScalar("SELECT HDU_PK_ID FROM FRW_tDraft"))(1)))

        FnNeedChecker(Mnu)
        FnSave("NC", Maker, {Row1})
        ' The queued new record is loaded by its key. Key -1 matches nothing and gives V017.
        Dim arrRet As String() = FnFetch("U", FnScalar("SELECT HDU_PK_ID FROM FRW_tUnAuth"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal({"100"}, FnGrid(arrRet(1)))
        Assert.Equal({"V017"}, FnMsgIDs(FnFetch("U", "-1")(1)))
    End Sub

    <Fact>
    Public Sub FetchHistory_ShowsTheRowsWithTheApproversAddress()
        FnNeedChecker(Mnu)
        FnSave("NC", Maker, {Row1})
        FnSave("A", Checker, {Row1})
        FnQuery("INSERT INTO GEN_tAddress (EntityType, EntityID, AddrLine1, City) VALUES ('AUTH', @0, '1 Bank Street', 'Pune')", Checker)
        ' The history grid row carries the approver's ID, and the address as nested XML whose
        ' ITEMDET holds City.
        Dim arrRet As String() = FnFetch("H")
        Assert.Equal("-1", arrRet(0))
        Assert.Equal({Checker}, FnGrid(arrRet(1), "AuthID"))
        Assert.Equal("Pune", XElement.Parse(FnGrid(arrRet(1), "AuthAddress")(0)).Element("ITEMDET").Attribute("City").Value)
    End Sub

    <Fact>
    Public Sub Save_WrittenApprovedWithoutChecker_QueuedWithChecker_ASecondChangeUpdatesTheEntry()
        ' Without a checker, both rows are written approved.
        Assert.Equal("-1", FnSave("NC", Maker, {Row1, Row2})(0))
        Assert.Equal({"Y", "Y"}, FnStored("Approve"))
        Assert.Equal({"1", "2"}, FnStored("TimeBktID"))

        FnNeedChecker(Mnu)
        ' With a checker, the stored amounts stay 100 and 250.5, and only SendToEdit is set. The
        ' second MC save updates the single queued entry, and the modify fetch shows its amount 8.
        Assert.Equal("-1", FnSave("MC", Maker, {({"1", "2", "7"})})(0))
        Assert.Equal({"100", "250.5"}, FnStored())
        Assert.Equal({"Y", "Y"}, FnStored("SendToEdit"))
        Assert.Equal("-1", FnSave("MC", Maker, {({"1", "2", "8"})})(0))
        Assert.Equal("1", FnScalar("SELECT COUNT(*) FROM FRW_tUnAuth"))
        Assert.Contains("8", FnGrid(FnFetch("M")(1)))

        ' Clearing both tables keeps the approval setting, so a fresh NC save is stored with
        ' Approve N.
        FnQuery("DELETE FROM ALM_tTimeBktData")
        FnQuery("DELETE FROM FRW_tUnAuth")
        Assert.Equal("-1", FnSave("NC", Maker, {Row1})(0))
        Assert.Equal({"N"}, FnStored("Approve"))
    End Sub

    <Fact>
    Public Sub Drafts_SavedOverwrittenAndConfirmedWithTheDraftDeletedInOneTransaction()
        ' An NF save answers P005, and a GF save with the draft's key overwrites it with Row2.
        Assert.Equal({"P005"}, FnMsgIDs(FnSave("NF", Maker, {Row1})(1)))
        Dim strDraft As String = FnScalar("SELECT HDU_PK_ID FROM FRW_tDraft")
        Assert.Equal("-1", FnSave("GF", Maker, {Row2}, strDraft)(0))
        Assert.Contains("250.5", FnScalar("SELECT DraftXML FROM FRW_tDraft"))

        ' The unknown key 99 fails with P027, and no data row is stored.
        Dim arrRet As String() = FnSave("GC", Maker, {Row2}, "99")
        Assert.Equal("0", arrRet(0))
        Assert.Contains("P027", FnMsgIDs(arrRet(1)))
        Assert.Empty(FnStored())

        ' Confirming with the real key stores Row2 and deletes the draft.
        Assert.Equal("-1", FnSave("GC", Maker, {Row2}, strDraft)(0))
        Assert.Equal({"250.5"}, FnStored())
        Assert.Equal("0", FnScalar("SELECT COUNT(*) FROM FRW_tDraft"))
    End Sub

    <Fact>
    Public Sub Approve_WritesTheQueuedRowsWithTheApprover_ApprovalByTheMakerRefusedWithV040()
        ' Row1 is stored before the checker setting, so the later MC save queues a change to an
        ' existing record. The maker's approval of it is refused with V040.
        FnSave("NC", Maker, {Row1})
        FnNeedChecker(Mnu)
        FnSave("MC", Maker, {Row1, Row2})
        Dim arrRet As String() = FnSave("A", Maker, {Row1})
        Assert.NotEqual("-1", arrRet(0))
        Assert.Equal({"V040"}, FnMsgIDs(arrRet(1)))

        ' The checker approves with an empty grid, and the queued rows are written, not the
        ' request's. Both amounts are stored approved with the checker as LstApprvdBy, and the
        ' queue is emptied.
        arrRet = FnSave("A", Checker, {})
        Assert.Equal("-1", arrRet(0))
        Assert.Equal({"P003"}, FnMsgIDs(arrRet(1)))
        Assert.Equal({"100", "250.5"}, FnStored())
        Assert.Equal({Checker, Checker}, FnStored("LstApprvdBy"))
        Assert.Equal({"Y", "Y"}, FnStored("Approve"))
        Assert.Equal("0", FnScalar("SELECT COUNT(*) FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub Reject_RemovesTheQueuedChangeAndFlagsTheRows()
        FnNeedChecker(Mnu)
        FnSave("NC", Maker, {Row1})
        ' Rejecting flags the stored row with Reject Y, answers P004, and removes the queue entry.
        Dim arrRet As String() = FnSave("R", Checker, {Row1})
        Assert.Equal("-1", arrRet(0))
        Assert.Equal({"P004"}, FnMsgIDs(arrRet(1)))
        Assert.Equal({"Y"}, FnStored("Reject"))
        Assert.Equal("0", FnScalar("SELECT COUNT(*) FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub InvalidGrid_GivesOneMessagePerFault_AndWritesNothing()
        ' Four faults give four messages in one reply and store nothing: the unapproved time
        ' bucket 3, the unknown IR bucket 9, the amount x, and Row1 given twice.
        Dim arrRet As String() = FnSave("NC", Maker, {({"3", "1", "10"}), ({"1", "9", "x"}), Row1, Row1})
        Assert.Equal("0", arrRet(0))
        Assert.Equal({"V111", "V111", "V112", "V113"}, FnMsgIDs(arrRet(1)))
        Assert.Empty(FnStored())
    End Sub
End Class
