''' <summary>
''' Follows a document created through CreateDocumentByType from creation to deletion. It is read
''' back by id and by document number, updated with and without a history entry, and deleted with
''' its flows, attachments and thread. Other tests cover a refused create that must leave no rows,
''' and the flow, target, bill-number and thread look-ups. Most tests first create an unrelated
''' document, so table-wide counts and look-ups by id show that only the intended rows changed.
''' </summary>
Public Class DocumentTests
    Inherits DbTest

    <Fact>
    Public Sub DocumentIsCreatedReadUpdatedAndDeletedWithItsParts()
        NewDocument("Other", 0)
        Dim loCreated As VMsgDocument = NewDocument("Plan", 1, NewAttachment("plan.pdf", 1), NewAttachment("site.dwg", 2))
        Dim liId As Integer = loCreated.LeafID
        ' Gives every document the number 900 plus its id, so look-ups by number and by id give
        ' different results.
        Sql("UPDATE Message$Document SET MsgNumber = 900 + DocId")

        Dim loDoc As VMsgDocument = New VMsgDocument().GetDocumentById(liId)
        Assert.Equal({"Plan", "Remarks on Plan", "Body of Plan"}, {loDoc.Subject, loDoc.Remarks, loDoc.MsgBody})
        Assert.Equal({"plan.pdf", "site.dwg"}, loDoc.Attachments.Cast(Of Attachment).Select(Function(a) a.AttachedFileName))
        Assert.Equal(liId, loDoc.Thread.StartMessage.LeafID)
        Assert.Single(loDoc.MessageFlows)
        ' With 1 as the second argument, the first is taken as the document number: 900 + id finds
        ' "Plan", while the bare id on the next line finds nothing.
        Assert.Equal("Plan", New VMsgDocument().GetDocumentById(900 + liId, 1).Subject)
        Assert.Null(New VMsgDocument().GetDocumentById(liId, 1))

        ' With nothing flagged as changed, Update writes no history row.
        loDoc.Update()
        Assert.Equal(0, Count("Message_History", "MsgId = @p0", liId))
        loDoc.State = clsMsgCommon.MsgState.Approved
        ' This flag makes the next Update write exactly one history row holding the new state. Its
        ' Remarks column stays NULL, while the document's own remarks become "approved".
        loDoc.MessageManagementChanged = True
        loDoc.Remarks = "approved"
        loDoc.Update()
        Dim loHistory As DataTable = Sql("SELECT State, Remarks FROM Message_History WHERE MsgId = @p0", liId)
        Assert.Equal(CInt(clsMsgCommon.MsgState.Approved), CInt(loHistory.Rows.Cast(Of DataRow).Single()("State")))
        Assert.True(IsDBNull(loHistory.Rows(0)("Remarks")))
        Assert.Equal("approved", New VMsgDocument().GetDocumentById(liId).Remarks)

        ' The thread id is kept so the thread row can still be checked after Delete.
        Dim liThread As Integer = loDoc.Thread.LeafID
        Dim loLoaded As VMsgDocument = New VMsgDocument().GetDocumentById(liId)
        loLoaded.Delete()
        Assert.Null(loLoaded.VErr)
        Assert.Equal(0, Count("Message", "MsgId = @p0", liId))
        Assert.Equal(0, Count("Message$Document", "DocId = @p0", liId))
        Assert.Equal(0, Count("Message_Flow_Attachments", "MsgId = @p0", liId))
        Assert.Equal(0, Count("Message_Flow", "MsgId = @p0", liId))
        Assert.Equal(0, Count("Message_Thread", "ThreadId = @p0", liThread))
        ' Only the unrelated document's message remains.
        Assert.Equal(1, Count("Message", "1 = 1"))
    End Sub

    <Fact>
    Public Sub UpdateOfTheCreatingObjectCreatesOnlyTheAttachmentsAddedSince()
        Dim loDoc As VMsgDocument = NewDocument("Plan", 0, NewAttachment("plan.pdf", 1), NewAttachment("site.dwg", 2))
        loDoc.Remarks = "checked"
        ' The object that created the document still holds its two attachments, and Update does
        ' not insert them again.
        loDoc.Update()
        Assert.Equal(2, Count("Message_Flow_Attachments", "MsgId = @p0", loDoc.LeafID))

        loDoc.Attachments.Add(NewAttachment("notice.pdf", 3))
        ' Two Updates after adding a third attachment insert it only once, giving three rows in
        ' all.
        loDoc.Update()
        loDoc.Update()
        Assert.Equal({"notice.pdf", "plan.pdf", "site.dwg"}, Sql("SELECT AttachedFileName FROM Message_Flow_Attachments ORDER BY 1").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))))
    End Sub

    <Fact>
    Public Sub RefusedCreateLeavesNoRowAndFillsVErr()
        NewDocument("Kept", 0)
        Dim loBad As Attachment = NewAttachment("bad.pdf", 1)
        ' The create is made to fail on this attachment's size after the message, thread and
        ' document rows have been started.
        loBad.AttachSize = Double.NaN
        Dim loDoc As New VMsgDocument With {.Subject = "Refused"}
        loDoc.MessageFlows.Add(New CSWorkFlow.VMsgFlow)
        loDoc.Attachments.Add(loBad)
        loDoc.CreateDocumentByType(clsMsgCommon.MsgType.Document, 0)

        ' The failure shows as VErr code 1, with the transaction closed.
        Assert.Equal(1L, loDoc.VErr.Code)
        Assert.False(ModVariables.mbIsTransactionOn)
        For Each lsTable As String In {"Message", "Message_Thread", "Message$Document"}
            ' Each table holds only the unrelated document's row, so the refused document's rows
            ' were rolled back.
            Assert.Equal(1, Count(lsTable, "1 = 1"))
        Next
        Assert.Equal(0, Count("Message_Flow", "1 = 1"))
        Assert.Equal(0, Count("Message_Flow_Attachments", "1 = 1"))
    End Sub

    <Fact>
    Public Sub FlowAndThreadLookUpsOfDocuments()
        ' Two flows and three attachments; two extensions are pdf in different case.
        Dim loFirst As VMsgDocument = NewDocument("First", 2, NewAttachment("a.pdf", 1), NewAttachment("b.PDF", 2), NewAttachment("c.dwg", 3))
        Dim loSecond As New VMsgDocument With {.Subject = "Second", .BillNo = 41, .Thread = loFirst.Thread}
        loSecond.MessageFlows.Add(New CSWorkFlow.VMsgFlow)
        loSecond.CreateDocumentByType(clsMsgCommon.MsgType.Document, 2)
        Dim liFlows() As Integer = loFirst.MessageFlows.Cast(Of CSWorkFlow.VMsgFlow).Select(Function(f) f.FlowId).ToArray()
        ' Gives the second flow action type 5, originator state 2, designation 9 and the first
        ' flow as its previous flow.
        Sql("UPDATE Message_Flow SET ActionType = 5, OriginatorState = 2, TargetDesignationID = 9, PrevFlowId = @p1 WHERE FlowId = @p0", liFlows(1), liFlows(0))
        AddTarget(loFirst.LeafID, liFlows(0), 70, 700, 1)
        AddTarget(loFirst.LeafID, liFlows(1), 71, 701, 2)
        Dim liFirst As Integer = loFirst.LeafID

        ' Extension "pdf" matches both a.pdf and b.PDF.
        Assert.Equal(2, VMsgDocument.GetApprovedDrawing(liFirst, psExtensionType:="pdf").Tables(0).Rows.Count)
        Assert.Equal("c.dwg", CStr(VMsgDocument.GetApprovedDrawing(liFirst, piAttachOrder:=3).Tables(0).Rows(0)("AttachedFileName")))
        Assert.Equal(liFlows(1), CInt(VMsgDocument.GetMaxFlowID(liFirst)))
        Assert.Equal(liFlows(1), CInt(VMsgDocument.GetMaxFlowID(liFirst, piActionType:=5)))
        Assert.Equal(liFlows(1), CInt(VMsgDocument.GetMaxTragetFlowID(liFirst)))
        ' The second document has a flow but no target, so the result is 0.
        Assert.Equal(0, CInt(VMsgDocument.GetMaxTragetFlowID(loSecond.LeafID)))
        Assert.Equal(41, CInt(VMsgDocument.GetMaxBillNo()))
        Assert.Equal(liFlows(0), CInt(VMsgDocument.GetPrevFlow(liFlows(1)).Tables(0).Rows(0)("PrevFlowId")))
        ' The third argument matches the flow's originator state: target 71 with state 2 finds the
        ' second flow, and target 70 never does.
        Assert.Equal(liFlows(1), CInt(VMsgDocument.GetSrcFlowID(liFirst, 71, 2)))
        Assert.Equal(0, CInt(VMsgDocument.GetSrcFlowID(liFirst, 70, 2)))
        Assert.Equal(0, CInt(VMsgDocument.GetSrcFlowID(liFirst, 70, 3)))
        VMsgDocument.UpdateOriginator(liFlows(1), 3)
        ' After UpdateOriginator sets state 3, the same target is found with 3.
        Assert.Equal(liFlows(1), CInt(VMsgDocument.GetSrcFlowID(liFirst, 71, 3)))
        ' Designation 9 with 2 gives post 701 of the second flow's target; 1 in the same place
        ' gives no rows.
        Dim loPosts As DataTable = VMsgDocument.GetCurrentTargetPostID(liFirst, 9, 2).Tables(0)
        Assert.Equal({701}, loPosts.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("TargetPostID"))))
        Assert.Empty(VMsgDocument.GetCurrentTargetPostID(liFirst, 9, 1).Tables(0).Rows)

        Dim loDoc As New VMsgDocument
        Dim liThread As Integer = loFirst.Thread.LeafID
        ' With -1 in both leading arguments the thread is found. With 3 and 0 nothing is found,
        ' while 3 and 2 lead from the thread to the second document.
        Assert.Equal(liThread, loDoc.GetThreadIdByMsgId(-1, -1, loSecond.LeafID))
        Assert.Equal(0, loDoc.GetThreadIdByMsgId(3, 0, loSecond.LeafID))
        Assert.Equal(loSecond.LeafID, loDoc.GetMsgIdByThreadId(3, 2, liThread))
        Dim loMessages As DataTable = loDoc.GetMessagesByThreadId(liThread).Tables(0)
        Assert.Equal({liFirst, loSecond.LeafID}, loMessages.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("MsgId"))).OrderBy(Function(i) i))
        Assert.Equal(1, loDoc.GetMessagesByThreadId(liThread, psMsgSubTypId:="2").Tables(0).Rows.Count)
    End Sub
End Class
