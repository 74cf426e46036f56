''' <summary>
''' Tests VMsgActionItem against the database. Action items are made through NewAction, then read by
''' id, by number and by assignee, updated, listed with date, state and source filters, and deleted.
''' The second test writes proposal, project, site-information, site-visit and category-mapping rows
''' by raw SQL. It then checks that the site-visit lists join those tables, filter by department and
''' action mode, and treat due-date bounds as whole days. The first test also writes a plain
''' document, which the action lists are expected to leave out.
''' </summary>
Public Class ActionItemTests
    Inherits DbTest

    ''' <summary>
    ''' Every action made here has source class 3, source id 601 and category 7, and ends one day
    ''' after it starts; the source and category filters below rely on these values. A set VErr
    ''' fails the calling test right after the create.
    ''' </summary>
    Private Shared Function NewAction(ByVal psSubject As String, ByVal piAssignTo As Integer, ByVal pdtStart As Date,
                                      ByVal penMode As VMsgActionItem.Action_Mode) As VMsgActionItem
        Dim loAction As New VMsgActionItem With {.Subject = psSubject, .AssignTo = piAssignTo, .StartDate = pdtStart,
                                                 .EndDate = pdtStart.AddDays(1), .ActionMode = penMode, .Details = "Visit " & psSubject,
                                                 .ActionStatus = VMsgActionItem.Action_Status.Pending, .MsgSrcClsId = 3, .MsgSrcId = 601,
                                                 .CategoryId = 7}
        loAction.CreateActionByType(clsMsgCommon.MsgType.Action, 0)
        Assert.Null(loAction.VErr)
        Return loAction
    End Function

    <Fact>
    Public Sub ActionItemsAreCreatedReadUpdatedListedAndDeleted()
        NewDocument("Not an action", 0)
        Dim loFirst As VMsgActionItem = NewAction("Plot 1", 81, #4/1/2024 10:00#, VMsgActionItem.Action_Mode.WALK_IN)
        Dim loSecond As VMsgActionItem = NewAction("Plot 2", 82, #4/8/2024 10:00#, VMsgActionItem.Action_Mode.INVITATION)
        ' The number is read before every action's MsgNumber is raised by 500, so the lookup by
        ' number below only succeeds if it reads the stored column and not the id.
        Dim liNumber As Integer = CInt(Sql("SELECT MsgNumber FROM Message$ActionItem WHERE ActionId = @p0", loSecond.LeafID).Rows(0)(0))
        Sql("UPDATE Message$ActionItem SET MsgNumber = MsgNumber + 500")

        Dim loRead As VMsgActionItem = New VMsgActionItem().GetActionItemById(loSecond.LeafID)
        Assert.Equal({"Visit Plot 2", "82", "Plot 2"}, {loRead.Details, CStr(loRead.AssignTo), loRead.Subject})
        Assert.Equal(VMsgActionItem.Action_Mode.INVITATION, loRead.ActionMode)
        ' With 1 as the second argument, the first argument is matched as the message number, here
        ' the shifted liNumber + 500.
        Assert.Equal(loSecond.LeafID, New VMsgActionItem().GetActionItemById(liNumber + 500, 1).LeafID)
        ' The third argument narrows the lookup to an assignee: 82 finds the second action, while
        ' 81, the first action's assignee, gives Nothing.
        Assert.Equal(loSecond.LeafID, New VMsgActionItem().GetActionItemById(loSecond.LeafID, 0, 82).LeafID)
        Assert.Null(New VMsgActionItem().GetActionItemById(loSecond.LeafID, 0, 81))

        ' Only the status and the visit date change; afterwards the Message row is expected to
        ' keep subject "Plot 2" and category 7, and no Message_History row is expected.
        loRead.ActionStatus = VMsgActionItem.Action_Status.SitevisitDone
        loRead.VisitedOn = #4/9/2024 11:00#
        loRead.Update()
        Assert.Null(loRead.VErr)
        Dim loStored As VMsgActionItem = New VMsgActionItem().GetActionItemById(loSecond.LeafID)
        Assert.Equal(VMsgActionItem.Action_Status.SitevisitDone, loStored.ActionStatus)
        Assert.Equal(#4/9/2024 11:00#, loStored.VisitedOn)
        Assert.Equal({"Plot 2", "7"}, {New Message(loSecond.LeafID).Subject, CStr(New Message(loSecond.LeafID).CategoryId)})
        Assert.Equal(0, Count("Message_History", "1 = 1"))

        Assert.Equal({loFirst.LeafID, loSecond.LeafID}, MsgIds(VMsgActionItem.GetMessageActionItem()))
        ' The second action starts exactly at the upper bound of 8 April 10:00 and is expected to
        ' be left out of this range.
        Assert.Equal({loFirst.LeafID}, MsgIds(VMsgActionItem.GetMessageActionItem(pdtStartDateFrom:=#4/1/2024#, pdtStartDateTo:=#4/8/2024 10:00#)))
        Assert.Equal({loSecond.LeafID}, MsgIds(VMsgActionItem.GetSiteVisitActionItem(pdtStartDateFrom:=#4/2/2024#)))
        ' Both actions were made with source id 601, so this source and state filter keeps both.
        Assert.Equal({loFirst.LeafID, loSecond.LeafID}, MsgIds(VMsgActionItem.GetSiteVisitActionItem(plSrcId:=601, psState:="1")))

        ' After Delete, the action is gone from the list and from Message$ActionItem.
        loFirst.Delete()
        Assert.Null(loFirst.VErr)
        Assert.Equal({loSecond.LeafID}, MsgIds(VMsgActionItem.GetMessageActionItem()))
        Assert.Equal(0, Count("Message$ActionItem", "ActionId = @p0", loFirst.LeafID))
    End Sub

    <Fact>
    Public Sub SiteVisitListsJoinProposalsAndTakeWholeDays()
        Dim loFirst As VMsgActionItem = NewAction("Plot 1", 81, #4/1/2024 10:00#, VMsgActionItem.Action_Mode.WALK_IN)
        Dim loSecond As VMsgActionItem = NewAction("Plot 2", 82, #4/8/2024 10:00#, VMsgActionItem.Action_Mode.INVITATION)
        ' Proposal 21 is linked to the first action and proposal 22 to the second; only proposal
        ' 21 gets a B_SiteInformation row, so the second action's joined site fields come back
        ' empty.
        Sql("INSERT INTO BP_ProposalMessages(ProposalId, MessageID) VALUES (21, @p0), (22, @p1)", loFirst.LeafID, loSecond.LeafID)
        Sql("INSERT INTO B_ProjectDetails(ProposalId, OwnerName) VALUES (21, 'Rao'), (22, 'Patil')")
        Sql("INSERT INTO B_SiteInformation(ProposalId, Field1, PinCode) VALUES (21, 'North gate', '411007')")
        ' The first visit is due 5 April 18:30 with status 1, and the second 6 April 09:00 with
        ' status 3; the date and status filters below are traced against these values.
        Sql("INSERT INTO B_ProjectSiteVisits(ActionId, ProposalID, Duedate, Status) VALUES (@p0, 21, '2024-04-05 18:30', 1), (@p1, 22, '2024-04-06 09:00', 3)",
            loFirst.LeafID, loSecond.LeafID)
        ' Category 7 maps to department 5 and category 8 to department 6, so after this move the
        ' department filter "5" picks the first action and "6" picks the second.
        Sql("UPDATE Message SET CategoryId = 8 WHERE MsgId = @p0", loSecond.LeafID)
        Sql("INSERT INTO CategoryMapping(CategoryID, DeptID) VALUES (7, 5), (8, 6)")

        ' Only the second action was made with INVITATION mode, so only its proposal 22 comes
        ' back.
        Dim loData As DataTable = VMsgActionItem.GetSiteActionData(plActionMode:=VMsgActionItem.Action_Mode.INVITATION)
        Assert.Equal({22}, loData.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("PROPOSALID"))))
        Assert.Equal({loFirst.LeafID, loSecond.LeafID}, MsgIds(VMsgActionItem.GetSiteActionData(plSrcId:=601)))

        Assert.Equal({loFirst.LeafID, loSecond.LeafID}, MsgIds(VMsgActionItem.B_GetMessageActionItem()))
        Assert.Equal({loSecond.LeafID}, MsgIds(VMsgActionItem.B_GetMessageActionItem(psDeptIDs:="6")))
        Assert.Equal({loFirst.LeafID}, MsgIds(VMsgActionItem.GetSiteVisitActionItem(psDeptIDs:="5")))
        ' From 1 to 5 April with status 1, only the first visit qualifies; its row carries owner
        ' Rao, the gate and the pin code from the joined tables.
        Dim loVisits As DataTable = VMsgActionItem.B_GetMessageActionItem(psSiteVisitStatus:="1", pdtDueDateFrom:=#4/1/2024#, pdtDueDateTo:=#4/5/2024#)
        Assert.Equal({loFirst.LeafID}, MsgIds(loVisits))
        Assert.Equal({"Rao", "North gate", "411007"}, {CStr(loVisits.Rows(0)("OwnerName")), CStr(loVisits.Rows(0)("Field1")), CStr(loVisits.Rows(0)("PinCode"))})
        Assert.Equal("", CStr(VMsgActionItem.B_GetMessageActionItem(psSiteVisitStatus:="3").Rows(0)("Field1")))
        ' The times in these ranges do not narrow them. 20:00 to 08:00 on 5 April still matches
        ' the 18:30 visit, and 10:00 to midnight on 6 April matches the 09:00 one.
        Assert.Equal({loFirst.LeafID}, MsgIds(VMsgActionItem.B_GetMessageActionItem(pdtDueDateFrom:=#4/5/2024 20:00#, pdtDueDateTo:=#4/5/2024 8:00#)))
        Assert.Equal({loSecond.LeafID}, MsgIds(VMsgActionItem.B_GetMessageActionItem(pdtDueDateFrom:=#4/6/2024 10:00#, pdtDueDateTo:=#4/6/2024#)))
    End Sub
End Class
