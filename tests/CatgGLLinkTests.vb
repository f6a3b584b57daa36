''' <summary>
''' The category-to-GL-head link screen, through OM_CatgGLLink.
''' </summary>
Public Class CatgGLLinkTests
    ''' <summary>
    ''' Menu ID sent in every request and given to FnNeedChecker, so the approval setting a test
    ''' switches on applies to this screen.
    ''' </summary>
    Private Const Mnu As String = "FASCATGLNK"
    ''' <summary>
    ''' Name of the category master table in both the request and the reply; FnCell uses it to read
    ''' CatgId and CatgName back.
    ''' </summary>
    Private Const Mst As String = "FAS_tGLCatgMst"

    Public Sub New()
        ' Each test instance gets a new database, so rows and approval settings written by one
        ' test never reach another.
        FnFreshDatabase()
    End Sub

    Private Shared Function FnReq(ByVal strTag As String, ByVal strUser As String, ByVal strPurp As String, ByVal strID As String, ByVal strName As String, ByVal arrHeads() As String,
                                  Optional ByVal strHduPkID As String = "") As String
        ' Builds the full request: the master row with purpose, ID and name, an empty OprBrID, one
        ' grid ITEMDET per head ID marked GrdRecStatus N, an empty deleted-rows list, and the
        ' HDU_PK_ID key that draft and queued-change operations look up. For example, {"H1", "H2"}
        ' gives two ITEMDET rows.
        Return FnRequest(Mnu, strTag, strUser, "<FAS_tGLCatgMst><CatgPurpId>" & strPurp & "</CatgPurpId><CatgId>" & strID & "</CatgId><CatgName>" & strName &
                         "</CatgName></FAS_tGLCatgMst><TBLCONTROL><OprBrID/><CatgHeadLnk_GrdXml><NewDataSet>" &
                         String.Concat(arrHeads.Select(Function(h) "<ITEMDET GLHeadID=""" & h & """ GrdRecStatus=""N"" />")) &
                         "</NewDataSet></CatgHeadLnk_GrdXml><CatgHeadLnk_DelRows/></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>" & strHduPkID & "</HDU_PK_ID></TBLCONTROLDEF><TBLOMTASK/>")
    End Function

    ''' <summary>
    ''' Sends one built request to FnSetToDB and returns its reply array, where element 0 is "-1" on
    ''' success and element 1 is the reply XML carrying the messages. The defaults, name Loans and
    ''' purpose ASSET, are what later asserts expect to find stored.
    ''' </summary>
    Private Shared Function FnSave(ByVal strTag As String, ByVal strUser As String, ByVal strID As String, ByVal arrHeads() As String,
                                   Optional ByVal strName As String = "Loans", Optional ByVal strHduPkID As String = "", Optional ByVal strPurp As String = "ASSET") As String()
        Return New OM_CatgGLLink().FnSetToDB(FnReq(strTag, strUser, strPurp, strID, strName, arrHeads, strHduPkID))
    End Function

    Private Shared Function FnFetch(ByVal strTag As String, ByVal strID As String, Optional ByVal strHduPkID As String = "", Optional ByVal strPurp As String = "ASSET") As String()
        ' Every fetch is sent as Maker with an empty name and no grid rows, so only the tag, ID,
        ' purpose and HDU_PK_ID steer what FnFetchFrmDB loads.
        Return New OM_CatgGLLink().FnFetchFrmDB(FnReq(strTag, Maker, strPurp, strID, "", {}, strHduPkID))
    End Function

    Private Shared Function FnHeads(ByVal strReply As String) As String()
        ' A grid row may carry GLHeadID as an attribute or as a child element, so the attribute is
        ' tried first and the element second. A row with neither yields Nothing in the array.
        Return XElement.Parse(FnCell(strReply, "TBLCONTROL", "CatgHeadLnk_GrdXml")).Elements().Select(Function(r) If(r.Attribute("GLHeadID")?.Value, r.Element("GLHeadID")?.Value)).ToArray()
    End Function

    Private Shared Function FnLinks(Optional ByVal strCol As String = "GLHeadID") As String()
        ' Reads one column of the link table across all categories, ordered by GLHeadID so that
        ' arrays compare in a fixed order, with H1 before H2. strCol is spliced into the SQL, so
        ' it must be a column name.
        Return FnQuery("SELECT " & strCol & " FROM FAS_tGLCatgHeadLnk ORDER BY GLHeadID").Select(Function(r) Convert.ToString(r(0))).ToArray()
    End Function

    <Fact>
    Public Sub InitPage_FillsOprBrID_ListItemsComeByPurpose()
        Dim arrRet As String() = New OM_CatgGLLink().FnInitPage(FnReq("N", Maker, "", "", "", {}))
        Assert.Equal("-1", arrRet(0))
        ' OprBrID is filled from the session branch BR01, which FnRequest writes into evBrID.
        Assert.Equal("BR01", FnCell(arrRet(1), "TBLCONTROL", "OprBrID"))
        ' The list item is inserted only after init and is read back by its purpose, CATGPURP.
        FnQuery("INSERT INTO GEN_tListItem (Purpose, ItemValue, ItemText) VALUES ('CATGPURP', 'ASSET', 'Assets')")
        Assert.Equal("ASSET", XElement.Parse(New OM_CatgGLLink().FnRtnListItem("CATGPURP", FnReq("", Maker, "", "", "", {}))).Element("ListItem").Element("Value").Value)
    End Sub

    <Fact>
    Public Sub FetchNew_ProposesNextCatgIdPerCategoryPurpose_PurposeRequired()
        ' With no categories stored, the proposed ID is 1. After ASSET 1 is saved it becomes 2,
        ' while LIAB still starts at 1, so numbering runs per purpose. An empty purpose gives
        ' status "0" and V101.
        Assert.Equal("1", FnCell(FnFetch("N", "")(1), Mst, "CatgId"))
        FnSave("NC", Maker, "1", {"H1"})
        Assert.Equal("2", FnCell(FnFetch("N", "")(1), Mst, "CatgId"))
        Assert.Equal("1", FnCell(FnFetch("N", "", strPurp:="LIAB")(1), Mst, "CatgId"))
        Dim arrRet As String() = FnFetch("N", "", strPurp:="")
        Assert.Equal("0", arrRet(0))
        Assert.Equal({"V101"}, FnMsgIDs(arrRet(1)))
    End Sub

    <Fact>
    Public Sub FetchModify_LoadsTheStoredLinks_OrTheQueuedCopyWhenAChangeWaits()
        FnSave("NC", Maker, "1", {"H1", "H2"})
        Dim arrRet As String() = FnFetch("M", "1")
        Assert.Equal("-1", arrRet(0))
        Assert.Equal({"H1", "H2"}, FnHeads(arrRet(1)))
        Assert.Equal("Loans", FnCell(arrRet(1), Mst, "CatgName"))
        Assert.Equal("Approved", FnEntity(arrRet(1), "evRecStatus"))
        ' The fetched reply, retagged by FnNext, is accepted as a modify request as it stands.
        Assert.Equal("-1", New OM_CatgGLLink().FnSetToDB(FnNext(arrRet(1), "MC"))(0))

        ' Once the menu needs a checker, the MC save is queued. A modify fetch then shows the
        ' queued H3 instead of the stored heads, and both the modify and view fetches report
        ' "Awaiting approval".
        FnNeedChecker(Mnu)
        FnSave("MC", Maker, "1", {"H3"})
        arrRet = FnFetch("M", "1")
        Assert.Equal({"H3"}, FnHeads(arrRet(1)))
        Assert.Equal("Awaiting approval", FnEntity(arrRet(1), "evRecStatus"))
        Assert.Equal("Awaiting approval", FnEntity(FnFetch("V", "1")(1), "evRecStatus"))
    End Sub

    <Fact>
    Public Sub FetchView_ShowsTheStoredCategory_NoneGivesP019()
        FnSave("NC", Maker, "1", {"H1"})
        Dim arrRet As String() = FnFetch("V", "1")
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("Loans", FnCell(arrRet(1), Mst, "CatgName"))
        Assert.Equal({"H1"}, FnHeads(arrRet(1)))
        ' ID 5 was never saved, so the view fails with status "0" and P019.
        arrRet = FnFetch("V", "5")
        Assert.Equal("0", arrRet(0))
        Assert.Equal({"P019"}, FnMsgIDs(arrRet(1)))
    End Sub

    <Fact>
    Public Sub FetchDraftAndQueuedChange_ByHduPkID()
        FnSave("NF", Maker, "1", {"H7"})
        ' The NF save lands in FRW_tDraft, and the G fetch finds that draft by its HDU_PK_ID.
        Assert.Equal({"H7"}, FnHeads(FnFetch("G", "1", FnScalar("SELECT HDU_PK_ID FROM FRW_tDraft"))(1)))

        FnNeedChecker(Mnu)
        FnSave("NC", Maker, "2", {"H8"})
        ' With a checker needed, the NC save lands in FRW_tUnAuth, and the U fetch loads it by its
        ' key. Key -1 matches no entry and gives V017.
        Dim arrRet As String() = FnFetch("U", "2", FnScalar("SELECT HDU_PK_ID FROM FRW_tUnAuth"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal({"H8"}, FnHeads(arrRet(1)))
        arrRet = FnFetch("U", "2", "-1")
        Assert.Equal("0", arrRet(0))
        Assert.Equal({"V017"}, FnMsgIDs(arrRet(1)))
    End Sub

    <Fact>
    Public Sub FetchHistory_ShowsTheLinksWithTheApproversAddress()
        ' The history fetch needs a change approved by the checker. The address row is stored
        ' under EntityType AUTH and the checker's ID, and it comes back inside the grid row's
        ' AuthAddress attribute as nested XML, whose ITEMDET holds City.
        FnNeedChecker(Mnu)
        FnSave("NC", Maker, "1", {"H1"})
        FnSave("A", Checker, "1", {"H1"})
        FnQuery("INSERT INTO GEN_tAddress (EntityType, EntityID, AddrLine1, City) VALUES ('AUTH', @0, '1 Bank Street', 'Pune')", Checker)
        Dim arrRet As String() = FnFetch("H", "1")
        Assert.Equal("-1", arrRet(0))
        Dim rowLink As XElement = XElement.Parse(FnCell(arrRet(1), "TBLCONTROL", "CatgHeadLnk_GrdXml")).Element("ITEMDET")
        Assert.Equal(Checker, rowLink.Attribute("AuthID").Value)
        Assert.Equal("Pune", XElement.Parse(rowLink.Attribute("AuthAddress").Value).Element("ITEMDET").Attribute("City").Value)
    End Sub

    <Fact>
    Public Sub SaveNew_AutoApprovedWithoutChecker_QueuedWithChecker()
        ' With no approval setting, the new category is written at once with LstApprvdBy AUTO, and
        ' every link is marked approved.
        Assert.Equal("-1", FnSave("NC", Maker, "1", {"H1", "H2"})(0))
        Assert.Equal("AUTO", FnScalar("SELECT LstApprvdBy FROM FAS_tGLCatgMst"))
        Assert.Equal({"Y", "Y"}, FnLinks("Approve"))

        FnNeedChecker(Mnu)
        ' LIAB keeps this save apart from ASSET 1. The queue entry's ScrMVal joins purpose and ID
        ' with a pipe, giving "LIAB|1".
        Assert.Equal("-1", FnSave("NC", Maker, "1", {"H3"}, strPurp:="LIAB")(0))
        Assert.Equal("N", FnScalar("SELECT Approve FROM FAS_tGLCatgMst WHERE CatgPurpId = 'LIAB'"))
        Assert.Equal("Y", FnScalar("SELECT SendToEdit FROM FAS_tGLCatgMst WHERE CatgPurpId = 'LIAB'"))
        Assert.Equal("1", FnScalar("SELECT COUNT(*) FROM FRW_tUnAuth WHERE MnuID = @0 AND ScrMVal = 'LIAB|1'", Mnu))
    End Sub

    <Fact>
    Public Sub Modify_WrittenWithoutChecker_QueuedWithChecker_WithValuesKeptUntilApproval()
        FnSave("NC", Maker, "1", {"H1", "H2"})
        Assert.Equal("-1", FnSave("MC", Maker, "1", {"H3"}, "Term loans")(0))
        Assert.Equal({"H3"}, FnLinks())
        Assert.Equal("Term loans", FnScalar("SELECT CatgName FROM FAS_tGLCatgMst"))

        FnNeedChecker(Mnu)
        ' With a checker needed, the stored values stay H3 and Term loans, and only SendToEdit is
        ' set. The next MC save updates the one queued entry instead of adding a second, as the
        ' count of 1 and H5 in ScrXML show.
        Assert.Equal("-1", FnSave("MC", Maker, "1", {"H4"}, "Short loans")(0))
        Assert.Equal({"H3"}, FnLinks())
        Assert.Equal("Term loans", FnScalar("SELECT CatgName FROM FAS_tGLCatgMst"))
        Assert.Equal("Y", FnScalar("SELECT SendToEdit FROM FAS_tGLCatgMst"))
        Assert.Equal("-1", FnSave("MC", Maker, "1", {"H5"})(0))
        Assert.Equal("1", FnScalar("SELECT COUNT(*) FROM FRW_tUnAuth"))
        Assert.Contains("H5", FnScalar("SELECT ScrXML FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub Drafts_SavedOverwrittenAndConfirmedWithTheDraftDeletedInOneTransaction()
        ' An NF save answers P005 and stores a draft, and a GF save with that draft's key
        ' overwrites its XML.
        Assert.Equal({"P005"}, FnMsgIDs(FnSave("NF", Maker, "1", {"H1"})(1)))
        Dim strDraft As String = FnScalar("SELECT HDU_PK_ID FROM FRW_tDraft")
        Assert.Equal("-1", FnSave("GF", Maker, "1", {"H2"}, strHduPkID:=strDraft)(0))
        Assert.Contains("H2", FnScalar("SELECT DraftXML FROM FRW_tDraft"))

        ' A GC save with the unknown key 99 fails with P027 and leaves no category row, so the
        ' category write depends on the draft being found.
        Dim arrRet As String() = FnSave("GC", Maker, "1", {"H2"}, strHduPkID:="99")
        Assert.Equal("0", arrRet(0))
        Assert.Contains("P027", FnMsgIDs(arrRet(1)))
        Assert.Equal("0", FnScalar("SELECT COUNT(*) FROM FAS_tGLCatgMst"))

        ' Confirming with the real draft key writes the links and removes the draft.
        Assert.Equal("-1", FnSave("GC", Maker, "2", {"H2"}, strHduPkID:=strDraft)(0))
        Assert.Equal({"H2"}, FnLinks())
        Assert.Equal("0", FnScalar("SELECT COUNT(*) FROM FRW_tDraft"))
    End Sub

    <Fact>
    Public Sub Approve_WritesTheQueuedValuesWithTheApprover_ApprovalByTheMakerRefusedWithV040()
        FnNeedChecker(Mnu)
        FnSave("NC", Maker, "1", {"H1", "H2"})
        ' The maker cannot approve their own queued change: the reply is V040, and the category
        ' stays unapproved.
        Dim arrRet As String() = FnSave("A", Maker, "1", {"H1"})
        Assert.NotEqual("-1", arrRet(0))
        Assert.Equal({"V040"}, FnMsgIDs(arrRet(1)))
        Assert.Equal("N", FnScalar("SELECT Approve FROM FAS_tGLCatgMst"))

        ' The checker's approval writes the queued heads H1 and H2, not the H9 sent in the approve
        ' request. It stamps LstApprvdBy on the master and on every link, answers P003, and
        ' empties the queue.
        arrRet = FnSave("A", Checker, "1", {"H9"})
        Assert.Equal("-1", arrRet(0))
        Assert.Equal({"P003"}, FnMsgIDs(arrRet(1)))
        Assert.Equal("Y", FnScalar("SELECT Approve FROM FAS_tGLCatgMst"))
        Assert.Equal(Checker, FnScalar("SELECT LstApprvdBy FROM FAS_tGLCatgMst"))
        Assert.Equal({"H1", "H2"}, FnLinks())
        Assert.Equal({Checker, Checker}, FnLinks("LstApprvdBy"))
        Assert.Equal("0", FnScalar("SELECT COUNT(*) FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub Reject_RemovesTheQueuedChangeAndFlagsTheCategory()
        FnNeedChecker(Mnu)
        FnSave("NC", Maker, "1", {"H1"})
        ' Rejecting sets Reject to Y on the master and the link, answers P004, and removes the
        ' queue entry.
        Dim arrRet As String() = FnSave("R", Checker, "1", {"H1"})
        Assert.Equal("-1", arrRet(0))
        Assert.Equal({"P004"}, FnMsgIDs(arrRet(1)))
        Assert.Equal("Y", FnScalar("SELECT Reject FROM FAS_tGLCatgMst"))
        Assert.Equal({"Y"}, FnLinks("Reject"))
        Assert.Equal("0", FnScalar("SELECT COUNT(*) FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub InvalidRecord_GivesOneMessagePerFault_AndWritesNothing_TheCorrectedOneIsQueuedUnderItsStoredCatgId()
        FnNeedChecker(Mnu)
        ' An empty name and a repeated H1 produce V101 and V109 together in one reply. An empty
        ' grid gives V108 alone, and neither request writes a category.
        Dim arrRet As String() = FnSave("NC", Maker, "1", {"H1", "H1"}, "")
        Assert.Equal("0", arrRet(0))
        Assert.Equal({"V101", "V109"}, FnMsgIDs(arrRet(1)))
        Assert.Equal({"V108"}, FnMsgIDs(FnSave("NC", Maker, "1", {})(1)))
        Assert.Equal("0", FnScalar("SELECT COUNT(*) FROM FAS_tGLCatgMst"))

        ' The CatgId is read from the reply rather than assumed to be the 1 that was sent, and it
        ' matches the stored row. The checker then approves under that ID.
        Dim strID As String = FnCell(FnSave("NC", Maker, "1", {"H1"})(1), Mst, "CatgId")
        Assert.Equal(FnScalar("SELECT CatgId FROM FAS_tGLCatgMst"), strID)
        Assert.Equal("-1", FnSave("A", Checker, strID, {"H1"})(0))
        Assert.Equal("Y", FnScalar("SELECT Approve FROM FAS_tGLCatgMst"))
    End Sub
End Class
