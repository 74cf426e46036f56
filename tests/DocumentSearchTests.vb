''' <summary>
''' Checks the document list, the architect list, the mobile-app proposal list and the application
''' counts of VMsgDocument, and the combined search over template proposals and old proposals.
''' Before each test, after DbTest has emptied the tables, the constructor creates two documents.
''' Each has one flow set to FlowStatus 1, one target, a BPPMC_TemplateProposals row and a
''' BP_ProposalMessages link. It then creates a third document with no proposal. The two proposal
''' documents differ in state, source, mode, dates, numbers, case track, target, post and responder
''' flag, so each filter in the asserts picks out one of them.
''' </summary>
Public Class DocumentSearchTests
    Inherits DbTest

    ''' <summary>
    ''' Message ids of the two proposal documents; the constructor sets them and every test reads
    ''' them.
    ''' </summary>
    Private miFirst, miSecond As Integer

    ' Two documents with proposal rows, flows and targets; a third without a proposal.
    Public Sub New()
        ' Location 30 is the AreaCode that NewProposal writes into every proposal row, so a
        ' village-name search can reach the template proposals through it.
        Sql("INSERT INTO RECORD$LOCATION(LocationId, LocationName) VALUES (30, 'Aundh')")
        ' First: under review, source 501, Final mode, created 10 Mar 2024 at 9:00, proposal 11
        ' with an empty BCP number, TempNo T-11, case track FT, target 70 on post 700, responder
        ' flag 1.
        miFirst = NewProposal("Plan A", clsMsgCommon.MsgState.UnderReview, 501, Message.enMessageMode.Final, #3/10/2024 9:00#,
                              11, "", "T-11", "FT", #3/1/2024#, 70, 700, 1)
        ' Second: approved, source 502, Draft mode, created 20 May 2024 at 18:30, proposal 12 with
        ' BCP-12, TempNo T-12, case track BP, target 71 on post 701, responder flag 2.
        miSecond = NewProposal("Plan B", clsMsgCommon.MsgState.Approved, 502, Message.enMessageMode.Draft, #5/20/2024 18:30#,
                               12, "BCP-12", "T-12", "BP", #5/1/2024#, 71, 701, 2)
        ' Proposal lists leave this document out: the unfiltered architect list and the count of 2
        ' applications both show it.
        NewDocument("No proposal", 0)
    End Sub

    ''' <summary>
    ''' Creates a document the way a caller does, then writes the rows that the proposal lists read,
    ''' straight into the tables. Returns the new message id.
    ''' </summary>
    Private Shared Function NewProposal(ByVal psSubject As String, ByVal penState As clsMsgCommon.MsgState, ByVal piSource As Integer,
                                        ByVal penMode As Message.enMessageMode, ByVal pdtCreated As Date, ByVal piProposal As Integer,
                                        ByVal psBCPNo As String, ByVal psTempNo As String, ByVal psCaseTrack As String,
                                        ByVal pdtInward As Date, ByVal piTarget As Integer, ByVal piPost As Integer,
                                        ByVal piResponderActive As Integer) As Integer
        Dim loDoc As New VMsgDocument With {.Subject = psSubject, .State = penState, .MsgSrcClsId = 3, .MsgSrcId = piSource,
                                            .MessageMode = penMode, .CreationDate = pdtCreated}
        loDoc.MessageFlows.Add(New CSWorkFlow.VMsgFlow)
        loDoc.CreateDocumentByType(clsMsgCommon.MsgType.Document, 0)
        ' The flow id exists only after CreateDocumentByType has stored the flow, so it is read
        ' here and not before.
        Dim liFlow As Integer = CType(loDoc.MessageFlows(0), CSWorkFlow.VMsgFlow).FlowId
        Sql("UPDATE Message_Flow SET FlowStatus = 1 WHERE FlowId = @p0", liFlow)
        AddTarget(loDoc.LeafID, liFlow, piTarget, piPost, piResponderActive)
        ' PlotNo and CTSNo are built from the proposal id, e.g. 'CTS-12' for proposal 12, which
        ' later CTS searches match. The architect name becomes 'Kulkarni 11' or 'Kulkarni 12'.
        Sql("INSERT INTO BPPMC_TemplateProposals(ProposalID, DocId, BCPNO, TempNo, CaseTrack, CaseType, InwardDate, PlotNo, CTSNo, " &
            "AreaCode, ArchitectTypeName, ApplicantName, PlotArea, ActionID) VALUES (@p0, @p1, @p2, @p3, @p4, 1, @p5, 'P-' || @p0, " &
            "'CTS-' || @p0, 30, 'Kulkarni ' || @p0, 'Asha', 500, 0)", piProposal, loDoc.LeafID, psBCPNo, psTempNo, psCaseTrack, pdtInward)
        Sql("INSERT INTO BP_ProposalMessages(ProposalId, MessageID) VALUES (@p0, @p1)", piProposal, loDoc.LeafID)
        Return loDoc.LeafID
    End Function

    ''' <summary>
    ''' Keeps row order and duplicates, so an assert checks both which rows came back and in what
    ''' order.
    ''' </summary>
    Private Shared Function Ids(ByVal poTable As DataTable, Optional ByVal psColumn As String = "MsgId") As Integer()
        Return poTable.Rows.Cast(Of DataRow).Select(Function(r) CInt(r(psColumn))).ToArray()
    End Function

    <Fact>
    Public Sub DocumentListFiltersByItsFields()
        ' psState is a comma-separated list; only the approved second document falls in "3, 9".
        Assert.Equal({miSecond}, Ids(VMsgDocument.GetMessageDocument(psState:="3, 9")))
        Assert.Equal({miFirst}, Ids(VMsgDocument.GetMessageDocument(plSrcId:=501)))
        Assert.Equal({miSecond}, Ids(VMsgDocument.GetMessageDocument(psTargetPostID:="701, 702")))
        Assert.Equal({miSecond}, Ids(VMsgDocument.GetMessageDocument(psResponderActive:="2")))
        ' Both bounds at 12:00 on 10 Mar still take the first document, created at 9:00 that day,
        ' so this date range compares whole days.
        Assert.Equal({miFirst}, Ids(VMsgDocument.GetMessageDocument(pdtFromDate:=#3/10/2024 12:00#, pdtToDate:=#3/10/2024 12:00#)))
        ' Likewise, midnight bounds on 20 May still catch the 18:30 creation of the second.
        Assert.Equal({miSecond}, Ids(VMsgDocument.GetMessageDocument(pdtFromDate:=#5/20/2024#, pdtToDate:=#5/20/2024#)))
        Assert.Equal({miSecond, miFirst}, Ids(VMsgDocument.GetMessageDocument(psTEMPNoLike:="T-1")))
        ' "CP-1" lies inside BCP-12, so the match is not anchored at the start. The first
        ' document's empty BCP number never matches.
        Assert.Equal({miSecond}, Ids(VMsgDocument.GetMessageDocument(psBCPNOLike:="CP-1")))
        Assert.Equal({miFirst}, Ids(VMsgDocument.GetMessageDocument(psCaseTrack:="FT")))
        Assert.Equal({miFirst}, Ids(VMsgDocument.GetMessageDocument(penMessageMode:=Message.enMessageMode.Final)))
        Assert.Equal({miFirst, miSecond}, Ids(VMsgDocument.GetMessageDocument(psTEMPNoLike:="T-1", psSortBy:="Msg.MsgId", pbSortAscending:=True)))
        ' StartDate is copied from the creation date so the start-date filter has values; only the
        ' second's 20 May is on or after 1 May.
        Sql("UPDATE Message SET StartDate = MsgCreateDt WHERE MsgId IN (@p0, @p1)", miFirst, miSecond)
        Assert.Equal({miSecond}, Ids(VMsgDocument.GetMessageDocument(pdtStartFromDate:=#5/1/2024#)))
        ' FileNo carries the template proposal's TempNo.
        Assert.Equal("T-11", CStr(VMsgDocument.GetMessageDocument(plSrcId:=501).Rows(0)("FileNo")))
    End Sub

    <Fact>
    Public Sub ArchitectAndMobileListsShowProposalDocuments()
        Assert.Equal({miSecond, miFirst}, Ids(VMsgDocument.GetMessageDocumentByArchitect()))
        ' The state list "1" together with source 501 yields the first document only.
        Assert.Equal({miFirst}, Ids(VMsgDocument.GetMessageDocumentByArchitect(plSrcId:=501, psState:="1")))
        ' A temp number "X" that matches nothing still leaves the second document in place when a
        ' BCP filter is given.
        Assert.Equal({miSecond}, Ids(VMsgDocument.GetMessageDocumentByArchitect(psBCPNOLike:="BCP", psTEMPNoLike:="X")))
        Assert.Equal({miSecond}, Ids(VMsgDocument.GetMessageDocumentByArchitect(psBCPNOLike:="BCP")))
        Assert.Equal({miSecond}, Ids(VMsgDocument.GetMessageDocumentByArchitect(psCaseTrack:="BP")))

        ' Both proposal documents come back; they are sorted before the compare because this
        ' list's order is not checked.
        Dim loApproved As DataTable = VMsgDocument.GetProposalListforMobApp(IsApprovedOnly:=True).Tables(0)
        Assert.Equal({miFirst, miSecond}, Ids(loApproved).OrderBy(Function(i) i))
        ' ActionID comes back as DBNull, although both proposal rows were written with 0.
        Assert.True(IsDBNull(loApproved.Rows(0)("ActionID")))
        Assert.Equal({miSecond}, Ids(VMsgDocument.GetProposalListforMobApp(psFileNo:="BCP", IsApprovedOnly:=True).Tables(0)))
        ' Post 700 belongs to the first document's target, and the case-type list "1,2" includes
        ' the CaseType 1 that every proposal row has.
        Assert.Equal({miFirst}, Ids(VMsgDocument.GetProposalListforMobApp(piTargetPostId:=700, psCaseType:="1,2", IsApprovedOnly:=True).Tables(0)))
        Dim loAll As DataTable = VMsgDocument.GetProposalListforMobApp(psState:="1", psSortBy:="InwardDate").Tables(0)
        ' The first document fills two rows of this list, and the first row carries its target 70.
        Assert.Equal({miFirst, miFirst}, Ids(loAll))
        Assert.Equal(70, CInt(loAll.Rows(0)("TargetId")))

        Dim loDoc As New VMsgDocument
        ' Counts: 2 with no filter; 1 for type 3 on post "700"; 1 for state 3.
        Assert.Equal(2, loDoc.GetAllApplicationByID())
        Assert.Equal(1, loDoc.GetAllApplicationByID(piMsgTypeID:=3, psPostID:="700"))
        Assert.Equal(1, loDoc.GetAllApplicationByID(piState:=3))
    End Sub

    <Fact>
    Public Sub SearchesGiveOldAndApprovedProposalsTogether()
        ' Old proposal in village 30 with CTS-7, developer "Asha Builders", area 800 and case
        ' track BP.
        Dim loOld As New vOldProposalDetails With {.VillegeId = 30, .VillageName = "Aundh", .SurveyNo = "S-1", .CtsSurveyNo = "CTS-7",
                                                   .Developer = "Asha Builders", .ArchitectName = "Apte", .PlotArea = 800,
                                                   .ApprovedOn = #2/2/2010#, .CaseTrack = "BP"}
        Dim liOld As Integer = loOld.SaveOldProposalDetails()
        loOld.VillegeId = 40
        loOld.VillageName = "Baner"
        loOld.Developer = "Vikas"
        loOld.CtsSurveyNo = "X-9"
        loOld.SaveOldProposalDetails()

        ' "aun" matches Aundh. Template rows come before old ones. Of the template proposals only
        ' 12, the approved one, is returned. The old row's MsgId is 0, and the template row has
        ' RevProposalId 0.
        Dim loFound As DataTable = VMsgDocument.GetSearchResult(psVillageName:="aun").Tables(0)
        Assert.Equal({12, liOld}, Ids(loFound, "ProposalID"))
        Assert.Equal({miSecond, 0}, Ids(loFound))
        Assert.Equal(0, CInt(loFound.Rows(0)("RevProposalId")))
        ' "cts-1" matches CTS-12 regardless of case, and area 500 lies in 400–600. The old
        ' proposal's CTS-7 and its area of 800 fall outside.
        Assert.Equal({12}, Ids(VMsgDocument.GetSearchResult(psCtsSurveyNo:="cts-1", piPlotAreaFrom:=400, piPlotAreaTo:=600).Tables(0), "ProposalID"))
        ' "BUILDERS" matches "Asha Builders" without regard to case; the template applicant "Asha"
        ' does not contain it.
        Assert.Equal({liOld}, Ids(VMsgDocument.GetSearchResult(psDeveloper:="BUILDERS").Tables(0), "ProposalID"))
        Assert.Empty(VMsgDocument.GetSearchResult(msCaseTrack:="OC", psArchitectName:="kulkarni").Tables(0).Rows)
        ' The doubled quote stores the case track B'P.
        Sql("UPDATE BPPMC_TemplateProposals SET CaseTrack = 'B''P' WHERE ProposalID = 12")
        ' Passing B'P with its quote still finds template proposal 12. Developer "asha" brings the
        ' old proposal along with it.
        Assert.Equal({12, liOld}, Ids(VMsgDocument.GetSearchResult(msCaseTrack:="B'P", psDeveloper:="asha").Tables(0), "ProposalID"))

        ' This search covers old proposals only; "cts" matches CTS-7 but not X-9.
        Assert.Equal({liOld}, Ids(VMsgDocument.GetOldSearchResult(psCtsSurveyNo:="cts").Tables(0), "ProposalID"))
        Assert.Equal(2, VMsgDocument.GetOldSearchResult(piVillegeId:="30, 40").Tables(0).Rows.Count)
    End Sub
End Class
