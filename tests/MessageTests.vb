''' <summary>
''' Reads messages through Message's constructor and its look-ups on documents created for the
''' purpose: the previous message, the source person's type, the category and the thread count. It
''' then checks the flag changes made by MarkDelete, MarkRecover, ResolveThread and Update, and the
''' one-field updaters. Most changes are followed by CommitTransaction(mbIsTransactionOn) before SQL
''' reads the rows, since they run in the library's transaction. An unrelated message shows that
''' each updater touches only its own row.
''' </summary>
Public Class MessageTests
    Inherits DbTest

    <Fact>
    Public Sub MessagesAreReadWithSourceCategoryAndPreviousMessageAndKeptUp()
        ' Both persons have class 3; subclass 1 is read back as HRMS.Expert and subclass 2 as
        ' HRMS.Consumer.
        Sql("INSERT INTO Person(PersonId, PersonClsID, PersonSubClsID, Name) VALUES (501, 3, 1, 'Expert'), (502, 3, 2, 'Consumer')")
        Sql("INSERT INTO ObjectCategory(CategoryID, CategoryName) VALUES (8, 'Residential')")
        Dim loFirst As New VMsgDocument With {.Subject = "First", .MsgSrcClsId = 3, .MsgSrcId = 501, .CategoryId = 8}
        loFirst.CreateDocumentByType(clsMsgCommon.MsgType.Document, 0)
        ' Shares the first message's thread and points to it through PrvMsgId.
        Dim loSecond As New VMsgDocument With {.Subject = "Second", .MsgSrcClsId = 3, .MsgSrcId = 502,
                                               .PrvMsgId = loFirst.LeafID, .Thread = loFirst.Thread}
        loSecond.Attachments.Add(NewAttachment("a.pdf", 1))
        loSecond.MessageFlows.Add(New CSWorkFlow.VMsgFlow)
        loSecond.CreateDocumentByType(clsMsgCommon.MsgType.Document, 0)
        Dim liFirst As Integer = loFirst.LeafID, liSecond As Integer = loSecond.LeafID
        Dim liThread As Integer = loFirst.Thread.LeafID

        Assert.Equal("First", New Message(liFirst).Subject)
        Assert.Equal(liFirst, New Message().GetMessageById(liSecond).PrvMsgId)
        ' GetMessageObjects takes its filter as SQL condition text.
        Dim loMessages As Collection = New Message().GetMessageObjects("ThreadId = " & liThread)
        Assert.Equal({"First", "Second"}, loMessages.Cast(Of Message).Select(Function(m) m.Subject).OrderBy(Function(s) s))
        Assert.Equal(liFirst, New Message(liSecond).PreviousMessage.LeafID)
        ' With no previous message, PreviousMessage gives an object whose LeafID is 0, not
        ' Nothing.
        Assert.Equal(0, New Message(liFirst).PreviousMessage.LeafID)
        Assert.Equal(501L, Assert.IsType(Of HRMS.Expert)(New Message(liFirst).MsgSource).LeafId)
        Assert.Equal(502L, Assert.IsType(Of HRMS.Consumer)(New Message(liSecond).MsgSource).LeafId)
        Assert.Equal("Residential", New Message(liFirst).Category.CategoryName)
        ' The second message has no category, so Category is Nothing.
        Assert.Null(New Message(liSecond).Category)
        Assert.Equal(2, New Message().GetCountOfMessagesInThread(liThread))

        ' MarkDelete sets OriginatorActive to 2 and leaves the source id alone; MarkRecover sets
        ' it back to 1.
        Call New Message(liFirst).MarkDelete(True)
        clsMsgCommon.CommitTransaction(ModVariables.mbIsTransactionOn)
        Assert.Equal(2, CInt(Sql("SELECT OriginatorActive FROM Message WHERE MsgId = @p0", liFirst).Rows(0)(0)))
        Assert.Equal(501, CInt(Sql("SELECT MsgSrcId FROM Message WHERE MsgId = @p0", liFirst).Rows(0)(0)))
        Call New Message(liFirst).MarkRecover(True)
        clsMsgCommon.CommitTransaction(ModVariables.mbIsTransactionOn)
        Assert.Equal(1, CInt(Sql("SELECT OriginatorActive FROM Message WHERE MsgId = @p0", liFirst).Rows(0)(0)))

        ' Resolving from the second message marks both messages of the thread resolved; the count
        ' runs on the same connection before any commit.
        Call New Message(liSecond).ResolveThread(True)
        Assert.Equal(2, Count("Message", "Resolved = 1"))
        ' Update with MessageManagementChanged writes the cleared flag for the first message only.
        Dim loReopened As New Message(liFirst) With {.Resolved = False, .MessageManagementChanged = True}
        loReopened.Update()
        clsMsgCommon.CommitTransaction(ModVariables.mbIsTransactionOn)
        Assert.Equal(1, Count("Message", "Resolved = 1"))
    End Sub

    <Fact>
    Public Sub SourceClassIsReadAndKeptByMarkDelete()
        Sql("INSERT INTO OrgPerson__Info(Id, ClsId, Name) VALUES (77, 9, 'Office')")
        NewDocument("Other", 0)
        Dim loDoc As New VMsgDocument With {.Subject = "From an office", .MsgSrcClsId = 9, .MsgSrcId = 77}
        loDoc.CreateDocumentByType(clsMsgCommon.MsgType.Document, 0)
        Dim loMsg As New Message(loDoc.LeafID)
        Assert.Equal(9L, loMsg.MsgSrcClsId)

        loMsg.MarkDelete(True)
        clsMsgCommon.CommitTransaction(ModVariables.mbIsTransactionOn)
        ' MarkDelete keeps the source class and id as they were.
        Assert.Equal({9, 77}, Sql("SELECT MsgSrcClsId, MsgSrcId FROM Message WHERE MsgId = @p0", loDoc.LeafID).Rows(0).ItemArray.Select(Function(v) CInt(v)))
    End Sub

    <Fact>
    Public Sub OneFieldUpdatersWriteTheirFieldOfTheirMessageOnly()
        Dim loOther As VMsgDocument = NewDocument("Other", 0)
        Dim loDoc As VMsgDocument = NewDocument("Doc", 1, NewAttachment("a.pdf", 1))
        Dim liId As Integer = loDoc.LeafID
        Dim liFlow As Integer = CType(loDoc.MessageFlows(0), CSWorkFlow.VMsgFlow).FlowId
        AddTarget(liId, liFlow, 70, 700, 1)

        ' UpdateMsgSrcID and UpdateCurrentDesignationID write values set on the object; the other
        ' updaters take their values as arguments.
        Dim loMsg As New Message(liId) With {.MsgSrcId = 44, .MsgSrcPostId = 45, .CurrentDesignationID = 46}
        loMsg.UpdateMsgSrcID(liId)
        loMsg.UpdateCurrentDesignationID(liId)
        loMsg.UpdateStatusReason(liId, 4)
        loMsg.UpdatePhaseProgram(liId, 5)
        loMsg.UpdateBillStatus(liId, Message.enBillStatus.Paid)
        loMsg.UpdateMesssageMode(liId, Message.enMessageMode.Final)
        loMsg.UpdateIntegratedStatus(liId, Message.enIntegrated.Yes)
        loMsg.UpdateTargetPostID(liId, liFlow, 71, 710)
        loMsg.UpdateAttachOrderById(CType(loMsg.Attachments(0), Attachment).AttachID, 9)

        Dim loRow As DataRow = Sql("SELECT MsgSrcId, MsgSrcPostId, CurrentDesignationID, StatusReason, PhaseID, BillStatus, MessageMode, IsIntegrated " &
                                   "FROM Message WHERE MsgId = @p0", liId).Rows(0)
        ' Paid is stored as 1, and Final and Yes as 2.
        Assert.Equal({44, 45, 46, 4, 5, 1, 2, 2}, loRow.ItemArray.Select(Function(v) CInt(v)))
        ' The one target row is replaced with 71 and 710 rather than a new row being added.
        Assert.Equal({71, 710}, Sql("SELECT TargetId, TargetPostID FROM Message_Flow_Target").Rows(0).ItemArray.Select(Function(v) CInt(v)))
        Assert.Equal(9, CInt(Sql("SELECT AttachOrder FROM Message_Flow_Attachments").Rows(0)(0)))
        ' The unrelated message keeps a NULL source and zero status reason and bill status.
        Assert.Equal(0, Count("Message", "MsgId = @p0 AND (MsgSrcId IS NOT NULL OR StatusReason <> 0 OR BillStatus <> 0)", loOther.LeafID))
    End Sub
End Class
