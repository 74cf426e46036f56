''' <summary>
''' Tests VMsgQuery. CreateQuery fills Message$Query_State with one unlocked, unreplied row per
''' target already in Message_Flow_Target under the new message's id, plus the rows given in
''' QueryState. The query is then read, updated and deleted. Lists filter bugs created as VMsgBug,
''' and inbox reads cover queries with attachments. Changes are committed with CommitTransaction
''' before SQL reads them.
''' </summary>
Public Class QueryTests
    Inherits DbTest

    ' The id the next message will get, so that the workflow's targets can be in place before it.
    Private Shared Function NextMsgId() As Integer
        ' nextval takes an id, and setval with false hands the same id back to the next nextval,
        ' so the next message created gets it.
        Dim liId As Integer = CInt(Sql("SELECT nextval(pg_get_serial_sequence('message', 'msgid'))").Rows(0)(0))
        Sql("SELECT setval(pg_get_serial_sequence('message', 'msgid'), @p0, false)", CLng(liId))
        Return liId
    End Function

    Private Shared Function Responders(ByVal piQryId As Integer) As String()
        ' Each responder becomes "id/locked/replied", ordered by id.
        Return Sql("SELECT ResponderId, Locked, Replied FROM Message$Query_State WHERE QryId = @p0 ORDER BY ResponderId", piQryId).Rows _
            .Cast(Of DataRow).Select(Function(r) String.Join("/", r.ItemArray)).ToArray()
    End Function

    <Fact>
    Public Sub QueryGetsItsRespondersAndIsReadUpdatedAndDeleted()
        NewDocument("Not a query", 0)
        Dim liId As Integer = NextMsgId()
        ' Targets are put in place for a message id not yet used, before the query exists.
        AddTarget(liId, 0, 70, 700, 1)
        AddTarget(liId, 0, 71, 701, 1)
        Dim loState As New DataTable
        For Each lsColumn As String In {"ResponderClsId", "ResponderSubClsId", "ResponderId", "Locked", "Replied"}
            loState.Columns.Add(lsColumn)
        Next
        ' Responder 90 is locked and has replied, and so becomes "90/1/1".
        loState.Rows.Add(4, 1, 90, True, True)
        Dim loQuery As New VMsgQuery With {.Subject = "Why the setback?", .IsReply = True, .QueryState = loState}
        loQuery.CreateQuery()
        clsMsgCommon.CommitTransaction(ModVariables.mbIsTransactionOn)
        Assert.Equal(liId, loQuery.LeafID)
        Assert.Equal({"70/0/0", "71/0/0", "90/1/1"}, Responders(liId))
        ' Filling the responders again leaves three rows, so no duplicates are added.
        loQuery.PopulateResponders(liId)
        Assert.Equal(3, Responders(liId).Length)

        Dim loRead As VMsgQuery = New VMsgQuery().GetQueryById(liId)
        Assert.Equal("Why the setback?", loRead.Subject)
        Assert.True(loRead.IsReply)
        Assert.Null(New VMsgQuery().GetQueryById(99))

        ' Select returns an array, so rows can be removed from the table inside this loop.
        For Each loRow As DataRow In loRead.QueryState.Select("ResponderId <> 90")
            loRead.QueryState.Rows.Remove(loRow)
        Next
        loRead.QueryState.Rows(0)("Locked") = 0
        ' With QueryStateChanged set, Update rewrites the responder rows from QueryState: only 90
        ' remains, now unlocked.
        loRead.QueryStateChanged = True
        loRead.IsReply = False
        loRead.Update()
        clsMsgCommon.CommitTransaction(ModVariables.mbIsTransactionOn)
        Assert.Equal({"90/0/1"}, Responders(liId))
        Assert.False(New VMsgQuery().GetQueryById(liId).IsReply)

        loRead.Delete()
        clsMsgCommon.CommitTransaction(ModVariables.mbIsTransactionOn)
        Assert.Equal(0, Count("Message$Query", "1 = 1"))
        Assert.Empty(Responders(liId))
        ' Only the unrelated document remains.
        Assert.Equal(1, Count("Message", "1 = 1"))
    End Sub

    <Fact>
    Public Sub QueryListsAndInbox()
        ' Shortfall, category 8 and no flow; the second bug has category 9 and a flow with target
        ' 70.
        Dim loFirst As New VMsgBug With {.Subject = "Listed bug", .State = clsMsgCommon.MsgState.Shortfall, .CategoryId = 8}
        loFirst.CreateBugByType(clsMsgCommon.MsgType.Bug, 0)
        Dim loSecond As New VMsgBug With {.Subject = "Other bug", .CategoryId = 9}
        loSecond.MessageFlows.Add(New CSWorkFlow.VMsgFlow)
        loSecond.CreateBugByType(clsMsgCommon.MsgType.Bug, 0)
        AddTarget(loSecond.LeafID, CType(loSecond.MessageFlows(0), CSWorkFlow.VMsgFlow).FlowId, 70, 700, 1)
        Sql("UPDATE Message$Bug SET Category = 'UI' WHERE BugId = @p0", loFirst.LeafID)
        Dim loQueries As New VMsgQuery

        Assert.Equal({loFirst.LeafID, loSecond.LeafID}, MsgIds(loQueries.GetMessageQueries()))
        Assert.Equal({loFirst.LeafID}, MsgIds(loQueries.GetMessageQueries(psState:="2, 5")))
        Assert.Equal({loSecond.LeafID}, MsgIds(loQueries.GetMessageQueries(plTargetId:=70, psResponderActive:="1")))
        ' The category type "UI" comes from Message$Bug and is combined with category id 8.
        Assert.Equal({loFirst.LeafID}, MsgIds(loQueries.GetMessageQueries(psMsgCategoryType:="UI", psCategoryID:="8")))
        Sql("UPDATE Message SET Rating = 4 WHERE MsgId = @p0", loSecond.LeafID)
        Assert.Equal({loSecond.LeafID}, MsgIds(loQueries.GetMessageQueries(piRating:=4)))
        Dim lfSorted = Function(pbAscending As Boolean) loQueries.GetMessageQueries(psSortBy:="Msg.MsgId", pbSortAscending:=pbAscending).Rows.Cast(Of DataRow).Select(Function(r) CInt(r("MsgId")))
        Assert.Equal({loFirst.LeafID, loSecond.LeafID}, lfSorted(True))
        Assert.Equal({loSecond.LeafID, loFirst.LeafID}, lfSorted(False))

        ' Created 3 Jul at 16:00 with two attachments; the older query was created 1 Jul at 9:00.
        Dim loInbox As New VMsgQuery With {.Subject = "Inbox", .CreationDate = #7/3/2024 16:00#}
        loInbox.Attachments.Add(NewAttachment("reply.pdf", 1))
        loInbox.Attachments.Add(NewAttachment("annex.pdf", 2))
        loInbox.CreateQuery()
        clsMsgCommon.CommitTransaction(ModVariables.mbIsTransactionOn)
        Dim loOlder As New VMsgQuery With {.Subject = "Older", .CreationDate = #7/1/2024 9:00#}
        loOlder.CreateQuery()
        clsMsgCommon.CommitTransaction(ModVariables.mbIsTransactionOn)

        ' An upper bound of 8:00 on 3 Jul still takes the 16:00 query, so the bound is a whole
        ' day. The query gives one row per attachment.
        Dim loDay As DataTable = loQueries.GetInboxMessage(pdtMsgCreateDtFrom:=#7/2/2024 12:00#, pdtMsgCreateDtTo:=#7/3/2024 8:00#)
        Assert.Equal({"annex.pdf", "reply.pdf"}, loDay.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("AttachedFileName"))).OrderBy(Function(s) s))
        Assert.Equal({loInbox.LeafID, loOlder.LeafID}, MsgIds(loQueries.GetInboxMessage(piMsgTypId:=0, pdtMsgCreateDtFrom:=#7/1/2024#, pdtMsgCreateDtTo:=#7/3/2024#)))
        Assert.Equal({loOlder.LeafID}, MsgIds(loQueries.GetInboxMessageByID(loOlder.LeafID)))
        ' With only a lower bound, the older query drops out.
        Assert.Equal({loInbox.LeafID}, MsgIds(loQueries.GetInboxMessage(piMsgTypId:=0, pdtMsgCreateDtFrom:=#7/2/2024#)))
    End Sub
End Class
