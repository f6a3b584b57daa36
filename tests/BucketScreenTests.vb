''' <summary>
''' The jobs that the interest-rate and the time bucket screens share, run through each screen's
''' OM class by the classes below. A bucket's limits are given as two whole numbers, lower and upper
''' (percent, or years).
''' </summary>
Public MustInherit Class BucketScreenTests
    ''' <summary>
    ''' Each subclass names its menu, bucket table, key column, upper-limit column and the
    ''' FRW_tSeqGen purpose that numbers its buckets.
    ''' </summary>
    Protected MustOverride ReadOnly Property Mnu As String
    Protected MustOverride ReadOnly Property Tbl As String
    Protected MustOverride ReadOnly Property KeyCol As String
    Protected MustOverride ReadOnly Property UpperCol As String
    Protected MustOverride ReadOnly Property SeqPurpose As String
    ''' <summary>
    ''' The OM object is returned as Object, so the calls made on it below are late-bound.
    ''' </summary>
    Protected MustOverride Function FnNewOM() As Object
    ''' <summary>
    ''' Gives the table XML of one bucket, which FnReq puts in front of the control tables.
    ''' </summary>
    Protected MustOverride Function FnBucket(ByVal strID As String, ByVal strLower As String, ByVal strUpper As String, ByVal strPurpose As String) As String
    ''' <summary>
    ''' The description text the screen is expected to store for the given limits.
    ''' </summary>
    Protected MustOverride Function FnDescription(ByVal strLower As String, ByVal strUpper As String) As String

    ''' <summary>
    ''' Each test gets its own empty database, so sequence values and queue counts start from
    ''' nothing.
    ''' </summary>
    Public Sub New()
        FnFreshDatabase()
    End Sub

    ''' <summary>
    ''' Sends an empty OprBrID and HDU_PK_ID unless one is given. strBrID goes to FnRequest, and the
    ''' approval test uses BR02 to be refused for another branch.
    ''' </summary>
    Protected Function FnReq(ByVal strTag As String, ByVal strUser As String, ByVal strID As String, ByVal strLower As String, ByVal strUpper As String,
                             Optional ByVal strPurpose As String = "DEP", Optional ByVal strHduPkID As String = "", Optional ByVal strBrID As String = "BR01") As String
        Return FnRequest(Mnu, strTag, strUser, FnBucket(strID, strLower, strUpper, strPurpose) & "<TBLCONTROL><OprBrID/></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>" &
                         strHduPkID & "</HDU_PK_ID></TBLCONTROLDEF><TBLOMTASK/>", strBrID)
    End Function

    ''' <summary>
    ''' strTag picks the action. In the tests, "NC" and "MC" save, "NF" stores a draft, "GF"
    ''' overwrites it, "GC" confirms it, "A" approves and "R" rejects.
    ''' </summary>
    Protected Function FnSave(ByVal strTag As String, ByVal strUser As String, ByVal strID As String, ByVal strLower As String, ByVal strUpper As String,
                              Optional ByVal strPurpose As String = "DEP", Optional ByVal strHduPkID As String = "", Optional ByVal strBrID As String = "BR01") As String()
        Return FnNewOM().FnSetToDB(FnReq(strTag, strUser, strID, strLower, strUpper, strPurpose, strHduPkID, strBrID), False)
    End Function

    ''' <summary>
    ''' Fetches pass zero limits and an empty purpose; only the ID, the tag and HDU_PK_ID are
    ''' varied.
    ''' </summary>
    Protected Function FnFetch(ByVal strTag As String, ByVal strID As String, Optional ByVal strHduPkID As String = "") As String()
        Return FnNewOM().FnFetchFrmDB(FnReq(strTag, Maker, strID, "0", "0", "", strHduPkID))
    End Function

    Protected Function FnDelete(ByVal strID As String, ByVal strLower As String, ByVal strUpper As String) As String()
        Return FnNewOM().FnDeleteFrmDB(FnReq("D", Maker, strID, strLower, strUpper))
    End Function

    ''' <summary>
    ''' Reads one column of the bucket with that key. The tests expect "" once the row is gone.
    ''' </summary>
    Protected Function FnStored(ByVal strID As String, ByVal strCol As String) As String
        Return FnScalar("SELECT " & strCol & " FROM " & Tbl & " WHERE " & KeyCol & " = @0", strID)
    End Function

    <Fact>
    Public Sub InitPage_FillsOprBrIDFromSession()
        Dim arrRet As String() = FnNewOM().FnInitPage(FnReq("N", Maker, "", "0", "0"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("BR01", FnCell(arrRet(1), "TBLCONTROL", "OprBrID"))
    End Sub

    ''' <summary>
    ''' Proposing an ID does not use up the sequence: two "N" fetches both offer 1. Saving bucket 1
    ''' sets CurVal to 1, so the next offer is 2.
    ''' </summary>
    <Fact>
    Public Sub FetchNew_ProposesNextIDOfTheScreensSequence()
        Assert.Equal("1", FnCell(FnFetch("N", "")(1), Tbl, KeyCol))
        Assert.Equal("1", FnCell(FnFetch("N", "")(1), Tbl, KeyCol))
        FnSave("NC", Maker, "1", "0", "2")
        Assert.Equal("1", FnScalar("SELECT CurVal FROM FRW_tSeqGen WHERE Purpose = @0", SeqPurpose))
        Assert.Equal("2", FnCell(FnFetch("N", "")(1), Tbl, KeyCol))
    End Sub

    <Fact>
    Public Sub FetchView_ShowsBucket_UnknownIDGivesV017()
        FnSave("NC", Maker, "1", "2", "5")
        Dim arrRet As String() = FnFetch("V", "1")
        Assert.Equal("-1", arrRet(0))
        Assert.Equal(FnDescription("2", "5"), FnCell(arrRet(1), Tbl, "Description"))
        Assert.Equal("Approved", FnEntity(arrRet(1), "evRecStatus"))
        arrRet = FnFetch("V", "9")
        Assert.Equal("0", arrRet(0))
        Assert.Equal({"V017"}, FnMsgIDs(arrRet(1)))
    End Sub

    ''' <summary>
    ''' Bucket 1 is saved before a checker is required and shows Approved. Bucket 2 is saved after,
    ''' so its "M" fetch returns the queued copy with APPROVE N.
    ''' </summary>
    <Fact>
    Public Sub FetchModify_ShowsQueuedCopyWhenAChangeWaits_ElseTheRow()
        FnSave("NC", Maker, "1", "0", "2")
        FnNeedChecker(Mnu)
        FnSave("NC", Maker, "2", "2", "5")
        Assert.Equal("Approved", FnEntity(FnFetch("M", "1")(1), "evRecStatus"))
        Assert.Equal("Awaiting approval", FnEntity(FnFetch("V", "2")(1), "evRecStatus"))
        Dim arrRet As String() = FnFetch("M", "2")
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("Awaiting approval", FnEntity(arrRet(1), "evRecStatus"))
        Assert.Equal("N", FnCell(arrRet(1), Tbl, "APPROVE"))
    End Sub

    ''' <summary>
    ''' "G" reads a draft, "H" a history row and "U" a queued change, each by HDU_PK_ID. The history
    ''' row written by the "MC" save holds the earlier upper limit 3, not the new 4.
    ''' </summary>
    <Fact>
    Public Sub FetchByHduPkID_LoadsDraftQueuedChangeAndHistoryRow()
        FnSave("NF", Maker, "1", "1", "2")
        Assert.Equal("2", FnCell(FnFetch("G", "1", FnScalar("SELECT HDU_PK_ID FROM FRW_tDraft"))(1), Tbl, UpperCol))

        FnSave("NC", Maker, "1", "0", "3")
        FnSave("MC", Maker, "1", "0", "4")
        Dim arrRet As String() = FnFetch("H", "1", FnScalar("SELECT HDU_PK_ID FROM " & Tbl & "Hist"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("3", FnCell(arrRet(1), Tbl, UpperCol))

        FnNeedChecker(Mnu)
        FnSave("NC", Maker, "2", "4", "6")
        arrRet = FnFetch("U", "2", FnScalar("SELECT HDU_PK_ID FROM FRW_tUnAuth"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("6", FnCell(arrRet(1), Tbl, UpperCol))

        ' An unknown key (99) or an empty one finds nothing and reports V017.
        Assert.Equal({"V017"}, FnMsgIDs(FnFetch("U", "2", "99")(1)))
        Assert.Equal({"V017"}, FnMsgIDs(FnFetch("G", "2", "")(1)))
    End Sub

    ''' <summary>
    ''' Without a checker, the row is written approved, with LstApprvdBy "Auto". With one, it is
    ''' written unapproved and marked SendToEdit, and its description waits in FRW_tUnAuth.
    ''' </summary>
    <Fact>
    Public Sub SaveNew_AutoApprovedWithoutChecker_QueuedWithChecker()
        Assert.Equal("-1", FnSave("NC", Maker, "1", "0", "2")(0))
        Assert.Equal("Y", FnStored("1", "Approve"))
        Assert.Equal("Auto", FnStored("1", "LstApprvdBy"))

        FnNeedChecker(Mnu)
        Assert.Equal("-1", FnSave("NC", Maker, "2", "2", "5")(0))
        Assert.Equal("N", FnStored("2", "Approve"))
        Assert.Equal("Y", FnStored("2", "SendToEdit"))
        Assert.Equal(FnDescription("2", "5"), FnScalar("SELECT Description FROM FRW_tUnAuth WHERE MnuID = @0 AND ScrMVal = '2'", Mnu))
    End Sub

    ''' <summary>
    ''' ID 1 is taken, so the new bucket is renumbered 2 and reported with P010. Approving ID 2 then
    ''' writes that bucket and leaves bucket 1 as it was.
    ''' </summary>
    <Fact>
    Public Sub SaveNew_TakenIDIsReplacedAndReportedWithP010_AndQueuedUnderTheNewID()
        FnSave("NC", Maker, "1", "0", "1")
        FnNeedChecker(Mnu)
        Dim arrRet As String() = FnSave("NC", Maker, "1", "1", "2")
        Assert.Equal("-1", arrRet(0))
        Assert.Contains("P010", FnMsgIDs(arrRet(1)))
        Assert.Equal("2", FnCell(arrRet(1), Tbl, KeyCol))

        Assert.Equal("-1", FnSave("A", Checker, "2", "1", "2")(0))
        Assert.Equal("1", FnStored("1", UpperCol))
        Assert.Equal("Auto", FnStored("1", "LstApprvdBy"))
        Assert.Equal("Y", FnStored("2", "Approve"))
        Assert.Equal("2", FnStored("2", UpperCol))
    End Sub

    ''' <summary>
    ''' Two modifications while a checker is required leave one queue entry holding the latest
    ''' values (5). The table keeps 3 until the approval writes 5.
    ''' </summary>
    <Fact>
    Public Sub Modify_WrittenWithoutChecker_QueuedWithChecker()
        FnSave("NC", Maker, "1", "0", "2")
        Assert.Equal("-1", FnSave("MC", Maker, "1", "0", "3")(0))
        Assert.Equal("3", FnStored("1", UpperCol))
        Assert.Equal(FnDescription("0", "3"), FnStored("1", "Description"))
        Assert.Equal("N", FnEntity(FnFetch("V", "1")(1), "evRecModifiedStatus"))

        FnNeedChecker(Mnu)
        Assert.Equal("-1", FnSave("MC", Maker, "1", "0", "4")(0))
        Assert.Equal("-1", FnSave("MC", Maker, "1", "0", "5")(0))
        Assert.Equal("1", FnScalar("SELECT COUNT(*) FROM FRW_tUnAuth WHERE ScrMVal = '1'"))
        Assert.Contains("<" & UpperCol & ">5</" & UpperCol & ">", FnScalar("SELECT ScrXML FROM FRW_tUnAuth"))
        Assert.Equal("3", FnStored("1", UpperCol))
        Assert.Equal(FnDescription("0", "3"), FnStored("1", "Description"))
        Assert.Equal("-1", FnSave("A", Checker, "1", "0", "3")(0))
        Assert.Equal("5", FnStored("1", UpperCol))
        Assert.Equal(FnDescription("0", "5"), FnStored("1", "Description"))
    End Sub

    <Fact>
    Public Sub ModifyMissingBucket_FailsAndWritesNothing()
        FnNeedChecker(Mnu)
        Assert.Equal("0", FnSave("MC", Maker, "7", "0", "2")(0))
        Assert.Equal("0", FnScalar("SELECT COUNT(*) FROM " & Tbl & "Hist"))
        Assert.Equal("0", FnScalar("SELECT COUNT(*) FROM FRW_tUnAuth"))
    End Sub

    ''' <summary>
    ''' P005 confirms the draft. Confirming with draft key 99 fails with P027 and writes no bucket.
    ''' Confirming with the real key writes the row and leaves FRW_tDraft empty.
    ''' </summary>
    <Fact>
    Public Sub Drafts_SavedOverwrittenAndConfirmedWithTheDraftDeletedInOneTransaction()
        Dim arrRet As String() = FnSave("NF", Maker, "1", "0", "2")
        Assert.Equal("-1", arrRet(0))
        Assert.Equal({"P005"}, FnMsgIDs(arrRet(1)))
        Dim strDraft As String = FnScalar("SELECT HDU_PK_ID FROM FRW_tDraft")
        Assert.Equal("-1", FnSave("GF", Maker, "1", "0", "7", strHduPkID:=strDraft)(0))
        Assert.Contains("<" & UpperCol & ">7</" & UpperCol & ">", FnScalar("SELECT DraftXML FROM FRW_tDraft"))

        arrRet = FnSave("GC", Maker, "1", "0", "7", strHduPkID:="99")
        Assert.Equal("0", arrRet(0))
        Assert.Contains("P027", FnMsgIDs(arrRet(1)))
        Assert.Equal("", FnStored("1", KeyCol))

        Assert.Equal("-1", FnSave("GC", Maker, "1", "0", "7", strHduPkID:=strDraft)(0))
        Assert.Equal("7", FnStored("1", UpperCol))
        Assert.Equal("0", FnScalar("SELECT COUNT(*) FROM FRW_tDraft"))
    End Sub

    ''' <summary>
    ''' The maker cannot approve their own change (V040). The checker's approval writes the queued
    ''' values, not the 9 sent in the request, and clears the queue.
    ''' </summary>
    <Fact>
    Public Sub Approve_WritesTheQueuedValues_ApprovalByTheMakerRefusedWithV040()
        FnNeedChecker(Mnu)
        FnSave("NC", Maker, "1", "0", "2")
        Dim arrRet As String() = FnSave("A", Maker, "1", "0", "2")
        Assert.Equal("0", arrRet(0))
        Assert.Equal({"V040"}, FnMsgIDs(arrRet(1)))

        arrRet = FnSave("A", Checker, "1", "0", "9")
        Assert.Equal("-1", arrRet(0))
        Assert.Equal({"P003"}, FnMsgIDs(arrRet(1)))
        Assert.Equal("2", FnStored("1", UpperCol))
        Assert.Equal("Y", FnStored("1", "Approve"))
        Assert.Equal("N", FnStored("1", "SendToEdit"))
        Assert.Equal(Checker, FnStored("1", "LstApprvdBy"))
        Assert.Equal("0", FnScalar("SELECT COUNT(*) FROM FRW_tUnAuth"))
    End Sub

    ''' <summary>
    ''' With two approvals required, a request from BR02 is refused with P008 because the entry
    ''' belongs to BR01. The first checker raises ApprvCnt to 1 of 2 (P014) and the row stays
    ''' unapproved. CHECKER2 reaches 2 of 2 and completes it, and a further approval gets P007.
    ''' </summary>
    <Fact>
    Public Sub Approve_NeedsEveryApprovalTheMenuAsks_FromTheEntrysBranch()
        FnNeedChecker(Mnu, 2)
        FnSave("NC", Maker, "1", "0", "2")
        Dim arrRet As String() = FnSave("A", Checker, "1", "0", "2", strBrID:="BR02")
        Assert.Equal("0", arrRet(0))
        Assert.Equal({"P008"}, FnMsgIDs(arrRet(1)))

        arrRet = FnSave("A", Checker, "1", "0", "2")
        Assert.Equal("-1", arrRet(0))
        Assert.Equal({"P014"}, FnMsgIDs(arrRet(1)))
        Assert.Equal("N", FnStored("1", "Approve"))

        Assert.Equal("-1", FnSave("A", "CHECKER2", "1", "0", "2")(0))
        Assert.Equal("Y", FnStored("1", "Approve"))
        Assert.Equal({"P007"}, FnMsgIDs(FnSave("A", Checker, "1", "0", "2")(1)))
    End Sub

    ''' <summary>
    ''' The reject request is made from the reply of the "U" fetch. The queue entry goes, and the
    ''' row is flagged Reject while keeping upper limit 2. A second reject finds no entry and ends
    ''' with Err006, yet the row can still be deleted.
    ''' </summary>
    <Fact>
    Public Sub Reject_RemovesTheQueuedChangeAndFlagsTheRow_WhichKeepsItsValuesAndMayThenBeDeleted()
        FnSave("NC", Maker, "1", "0", "2")
        FnNeedChecker(Mnu)
        FnSave("MC", Maker, "1", "0", "3")
        Dim strQueued As String = FnFetch("U", "1", FnScalar("SELECT HDU_PK_ID FROM FRW_tUnAuth"))(1)
        Dim arrRet As String() = FnNewOM().FnSetToDB(FnNext(strQueued, "R", Checker), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal({"P004"}, FnMsgIDs(arrRet(1)))
        Assert.Equal("Y", FnStored("1", "Reject"))
        Assert.Equal("2", FnStored("1", UpperCol))
        Assert.Equal(FnDescription("0", "2"), FnStored("1", "Description"))
        Assert.Equal("0", FnScalar("SELECT COUNT(*) FROM FRW_tUnAuth"))
        Assert.Equal("Err006", FnMsgIDs(FnSave("R", Checker, "1", "0", "2")(1)).Last())

        Assert.Equal("-1", FnDelete("1", "0", "2")(0))
        Assert.Equal("", FnStored("1", KeyCol))
    End Sub

    ''' <summary>
    ''' Buckets [0,2] and [2,5] may touch at 2. [1,3] overlaps both, so V104 appears twice. The same
    ''' limits under purpose LOAN are accepted, and bucket 1 may shrink to [0,1] without clashing
    ''' with itself.
    ''' </summary>
    <Fact>
    Public Sub Overlap_WithAnotherBucketOfThePurposeRefused_NotWithTheOwnRowOrAnotherPurpose()
        FnSave("NC", Maker, "1", "0", "2")
        Assert.Equal("-1", FnSave("NC", Maker, "2", "2", "5")(0))
        Dim arrRet As String() = FnSave("NC", Maker, "3", "1", "3")
        Assert.Equal("0", arrRet(0))
        Assert.Equal({"V104", "V104"}, FnMsgIDs(arrRet(1)))
        Assert.Equal("-1", FnSave("NC", Maker, "3", "1", "3", strPurpose:="LOAN")(0))
        Assert.Equal("-1", FnSave("MC", Maker, "1", "0", "1")(0))
    End Sub

    ''' <summary>
    ''' Deleting an approved bucket also drops its queued change. A bucket still waiting for its
    ''' first approval is refused with V099 and kept.
    ''' </summary>
    <Fact>
    Public Sub Delete_RemovesAnApprovedBucketAndItsQueuedChange_RefusesOneAwaitingACheckerWithV099()
        FnSave("NC", Maker, "1", "0", "2")
        FnNeedChecker(Mnu)
        FnSave("MC", Maker, "1", "0", "3")
        Dim arrRet As String() = FnDelete("1", "0", "3")
        Assert.Equal("-1", arrRet(0))
        Assert.Equal({"P002"}, FnMsgIDs(arrRet(1)))
        Assert.Equal("", FnStored("1", KeyCol))
        Assert.Equal("0", FnScalar("SELECT COUNT(*) FROM FRW_tUnAuth"))

        FnSave("NC", Maker, "2", "3", "4")
        arrRet = FnDelete("2", "3", "4")
        Assert.Equal("0", arrRet(0))
        Assert.Equal({"V099"}, FnMsgIDs(arrRet(1)))
        Assert.Equal("2", FnStored("2", KeyCol))
        Assert.Equal("1", FnScalar("SELECT COUNT(*) FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub UIEventEchoesTheRequest_ListItemsComeByPurpose()
        Dim arrRet As String() = FnNewOM().FnCallFrmUIEvent(FnReq("M", Maker, "5", "1", "2"), "Purpose", "Change")
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("5", FnCell(arrRet(1), Tbl, KeyCol))

        FnQuery("INSERT INTO GEN_tListItem (Purpose, ItemValue, ItemText) VALUES ('SLAB', 'DEP', 'Deposits')")
        Dim strList As String = FnNewOM().FnRtnListItem("SLAB", FnReq("", Maker, "", "0", "0"))
        Assert.Equal("DEP", XElement.Parse(strList).Element("ListItem").Element("Value").Value)
        ' A purpose with no list items still returns a ListItem element, but one with no children.
        Assert.False(XElement.Parse(FnNewOM().FnRtnListItem("NONE", FnReq("", Maker, "", "0", "0"))).Element("ListItem").HasElements)
    End Sub
End Class
