Imports System.IO

''' <summary>
''' Saves, updates and searches old proposals (vOldProposalDetails) and their building rows
''' (vOldProposalBuildingDetails), and reads the sanction report that joins the two. The search also
''' returns proposals kept as messages in ELLANO_TemplateProposals, whose village is read from
''' RECORD$LOCATION. The tests check how each search field matches, that a building update stays
''' under its own proposal, and that a village list that is not numbers is logged to Console.Error
''' and gives Nothing.
''' </summary>
Public Class OldProposalTests
    Inherits DbTest

    ''' <summary>
    ''' Survey number is "S-" plus the CTS number, developer is "Dev " plus the architect, and case
    ''' track is BP. Returns the new proposal id.
    ''' </summary>
    Private Shared Function SaveProposal(ByVal piVillage As Integer, ByVal psVillage As String, ByVal psCts As String,
                                         ByVal psArchitect As String, ByVal pdArea As Double, ByVal pdtApproved As Date) As Integer
        Dim loProposal As New vOldProposalDetails With {
            .VillegeId = piVillage, .VillageName = psVillage, .SurveyNo = "S-" & psCts, .CtsSurveyNo = psCts,
            .Developer = "Dev " & psArchitect, .ArchitectName = psArchitect, .PlotArea = pdArea,
            .ApprovedOn = pdtApproved, .Remark = "old", .CaseTrack = "BP"}
        Return loProposal.SaveOldProposalDetails()
    End Function

    ''' <summary>
    ''' The counts are strings; a positive Id after saving shows the row was stored.
    ''' </summary>
    Private Shared Sub SaveBuilding(ByVal piProposal As Integer, ByVal psBuildings As String)
        Dim loBuilding As New vOldProposalBuildingDetails With {
            .ProposalId = piProposal, .BuildingCount = psBuildings, .FloorCount = "4", .FlatCount = "16", .ShopCount = "2"}
        loBuilding.SaveOldProposalBuildingDetails()
        Assert.True(loBuilding.Id > 0)
    End Sub

    <Fact>
    Public Sub OldProposalsAreSavedUpdatedAndFoundWithProposalMessages()
        Dim liFirst As Integer = SaveProposal(10, "Aundh", "CTS-101", "Kulkarni", 500, #3/1/2019#)
        Dim liSecond As Integer = SaveProposal(20, "Baner", "CTS-202", "Deshpande", 900, #5/1/2020#)
        ' The second save gets the next id.
        Assert.Equal(liFirst + 1, liSecond)

        Dim loChanged As New vOldProposalDetails With {
            .VillegeId = 10, .VillageName = "Aundh", .SurveyNo = "S-9", .CtsSurveyNo = "CTS-109",
            .Developer = "Dev Joshi", .ArchitectName = "Joshi", .PlotArea = 650, .ApprovedOn = #3/1/2019#, .CaseTrack = "BP"}
        ' Overwrites the first proposal, giving it CTS-109 and architect Joshi.
        loChanged.Update(liFirst)

        ' A proposal kept as a message of the proposal system, in a village of RECORD$LOCATION.
        Dim loDoc As VMsgDocument = NewDocument("Proposal as message", 0)
        Sql("INSERT INTO RECORD$LOCATION(LocationId, LocationName) VALUES (30, 'Aundh Gaon')")
        ' Template proposal 77 belongs to the message, has architect "JOSHI AND SONS" and lies in
        ' area 30.
        Sql("INSERT INTO ELLANO_TemplateProposals(ProposalID, DocId, PlotNo, CTSNo, ApplicantName, ArchitectTypeName, PlotArea, CaseTrack, BCPNO, TempNo, AreaCode) " &
            "VALUES (77, @p0, 'P-1', 'cts-155', 'Sahil', 'JOSHI AND SONS', 300, 'BP', 'BCP/7', 'T/7', 30)", loDoc.LeafID)

        Dim loRows As DataTable = vOldProposalDetails.GetSearchResult(psArchitectName:="joshi").Tables(0)
        ' "joshi" finds the updated old proposal and template proposal 77, old one first. Ids are
        ' compared as text.
        Assert.Equal({CStr(liFirst), "77"}, loRows.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ProposalID"))))
        Assert.Equal("CTS-109", CStr(loRows.Rows(0)("CtsSurveyNo")))
        Assert.Equal(loDoc.LeafID, CInt(loRows.Rows(1)("MsgId")))

        ' Two old proposals plus one template proposal.
        Assert.Equal(3, vOldProposalDetails.GetSearchResult().Tables(0).Rows.Count)
    End Sub

    <Fact>
    Public Sub SearchMatchesSurveyAndVillageAsPrefixAndNamesAsSubstringWithoutCase()
        SaveProposal(10, "Aundh", "CTS-101", "Kulkarni", 500, #3/1/2019#)
        SaveProposal(20, "Baner", "XCTS-1", "Deshpande", 900, #5/1/2020#)

        ' CTS matches as a prefix without case: CTS-101 matches, XCTS-1 does not.
        Assert.Equal(1, vOldProposalDetails.GetSearchResult(psCtsSurveyNo:="cts-1").Tables(0).Rows.Count)
        Assert.Equal(1, vOldProposalDetails.GetSearchResult(psVillageName:="aun").Tables(0).Rows.Count)
        ' "und" lies inside Aundh but not at its start, so nothing matches.
        Assert.Equal(0, vOldProposalDetails.GetSearchResult(psVillageName:="und").Tables(0).Rows.Count)
        ' "PANDE" is found inside "Dev Deshpande".
        Assert.Equal(1, vOldProposalDetails.GetSearchResult(psDeveloper:="PANDE").Tables(0).Rows.Count)
        Assert.Equal(1, vOldProposalDetails.GetSearchResult(piVillegeId:=20).Tables(0).Rows.Count)
        ' A quote in the value leaves the query working and matches no row.
        Assert.Equal(0, vOldProposalDetails.GetSearchResult(psArchitectName:="O'Neil").Tables(0).Rows.Count)
    End Sub

    <Fact>
    Public Sub BuildingsAreSavedListedAndUpdatedOnlyUnderTheirProposal()
        Dim liProposal As Integer = SaveProposal(10, "Aundh", "CTS-101", "Kulkarni", 500, #3/1/2019#)
        SaveBuilding(liProposal, "1")
        SaveBuilding(liProposal, "2")
        Dim loRows As DataTable = vOldProposalBuildingDetails.GetBuildingDetails(liProposal).Tables(0)
        Assert.Equal(2, loRows.Rows.Count)
        ' Row 1 is building "2".
        Dim liId As Integer = CInt(loRows.Rows(1)("Id"))

        Dim loBuilding As New vOldProposalBuildingDetails With {
            .ProposalId = liProposal, .BuildingCount = "3", .FloorCount = "7", .FlatCount = "28", .ShopCount = "0"}
        loBuilding.Update(liId)
        loBuilding.ProposalId = liProposal + 1
        loBuilding.BuildingCount = "99"
        ' Under a proposal id the building doesn't belong to, the update changes nothing, so "99"
        ' is never stored.
        loBuilding.Update(liId)

        loRows = vOldProposalBuildingDetails.GetBuildingDetails(liProposal).Tables(0)
        Assert.Equal({"1", "3"}, loRows.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("BuildingCount"))))
        Assert.Equal("7", CStr(loRows.Rows(1)("FloorCount")))
    End Sub

    <Fact>
    Public Sub SanctionDataJoinsBuildingsAndFiltersByVillageAreaAndYear()
        Dim liFirst As Integer = SaveProposal(10, "Aundh", "CTS-101", "Kulkarni", 500, #3/1/2019#)
        Dim liSecond As Integer = SaveProposal(20, "Baner", "CTS-202", "Deshpande", 900, #5/1/2020#)
        Dim liThird As Integer = SaveProposal(30, "Pashan", "CTS-303", "Apte", 1500, #7/1/2020#)
        ' A proposal without buildings does not appear in the report.
        SaveProposal(10, "Aundh", "CTS-104", "No buildings", 700, #3/1/2019#)
        SaveBuilding(liFirst, "1")
        SaveBuilding(liFirst, "2")
        SaveBuilding(liSecond, "5")
        SaveBuilding(liThird, "8")
        Dim loReport As New vOldProposalDetails
        Dim Ids = Function(poSet As DataSet) poSet.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CInt(r("Id"))).ToArray()

        ' One row per building, so the first proposal appears twice.
        Assert.Equal({liFirst, liFirst, liSecond, liThird}, Ids(loReport.GetOldSanctionData()))
        ' Spaces and a plus sign are accepted in the numeric village list, which picks villages 10
        ' and 30.
        Assert.Equal({liFirst, liFirst, liThird}, Ids(loReport.GetOldSanctionData(" 10, +30")))
        ' The year is the year of approval.
        Assert.Equal({liSecond, liThird}, Ids(loReport.GetOldSanctionData(piYear:=2020)))
        ' Of the areas 500, 900 and 1500 only 900 lies in 600–1000.
        Assert.Equal({liSecond}, Ids(loReport.GetOldSanctionData(mdPlotAreaFrom:=600, mdPlotAreaTo:=1000)))
        Dim loRow As DataRow = loReport.GetOldSanctionData(piYear:=2019).Tables(0).Rows(0)
        Assert.Equal(#3/1/2019#, CDate(loRow("SanctionDate")))
        Assert.Equal(2019, CInt(loRow("Year")))
    End Sub

    <Fact>
    Public Sub SanctionDataLogsANonNumericVillageIdAndGivesNothing()
        SaveProposal(10, "Aundh", "CTS-101", "Kulkarni", 500, #3/1/2019#)
        ' Console.Error is captured and restored in Finally, so a failing assert does not leave it
        ' redirected.
        Dim loOldError As TextWriter = Console.Error
        Dim loLog As New StringWriter
        Console.SetError(loLog)
        Try
            ' The non-numeric list gives Nothing and a log line naming the method.
            Assert.Null(New vOldProposalDetails().GetOldSanctionData("10, 1 OR 1=1"))
        Finally
            Console.SetError(loOldError)
        End Try
        Assert.Contains("GetOldSanctionData", loLog.ToString())
    End Sub
End Class
