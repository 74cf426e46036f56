''' <summary>
''' Tests how a thread is loaded, updated, resolved and deleted together with its messages, and that
''' a failed delete is reported through VErr. Each test builds its documents through NewDocument and
''' checks the stored rows with Count.
''' </summary>
Public Class ThreadTests
    Inherits DbTest

    <Fact>
    Public Sub ThreadHoldsItsMessagesAndIsUpdatedResolvedAndDeletedWithThem()
        Dim loFirst As VMsgDocument = NewDocument("Thread start", 0)
        ' Sharing loFirst.Thread puts the reply in the same thread. The next document gets its own
        ' thread, so it is the one message left after the delete.
        Dim loSecond As New VMsgDocument With {.Subject = "Reply", .Thread = loFirst.Thread}
        loSecond.CreateDocumentByType(clsMsgCommon.MsgType.Document, 0)
        NewDocument("Elsewhere", 0)

        Dim loThread As VThread = New VThread().GetThreadById(loFirst.Thread.LeafID)
        Assert.Equal("Thread start", loThread.Subject)
        Assert.Equal(loFirst.LeafID, loThread.StartMessage.LeafID)
        ' Sorting by LeafID keeps the check independent of the order Messages returns.
        Assert.Equal({loFirst.LeafID, loSecond.LeafID}, loThread.Messages.Cast(Of Message).Select(Function(m) m.LeafID).OrderBy(Function(i) i))
        Assert.Null(New VThread().GetThreadById(99))

        loThread.Subject = "Renamed"
        loThread.SubjectChanged = True
        loThread.Resolved = True
        loThread.ResolvedChanged = True
        loThread.Update()
        Dim loStored As VThread = New VThread().GetThreadById(loThread.LeafID)
        Assert.Equal("Renamed", loStored.Subject)
        Assert.True(loStored.Resolved)
        ' Update with ResolvedChanged set marks both messages of the thread resolved.
        Assert.Equal(2, Count("Message", "Resolved = 1"))
        ' SetResolved(False) clears the message rows, yet the stored thread still reads as
        ' resolved.
        loThread.SetResolved(False)
        Assert.Equal(0, Count("Message", "Resolved = 1"))
        Assert.True(New VThread().GetThreadById(loThread.LeafID).Resolved)

        loThread.Delete()
        ' Commit using the current transaction flag before counting rows.
        clsMsgCommon.CommitTransaction(ModVariables.mbIsTransactionOn)
        Assert.Equal(0, loThread.VErr.Code)
        Assert.Equal(0, Count("Message_Thread", "ThreadId = @p0", loThread.LeafID))
        Assert.Equal(0, Count("Message", "ThreadId = @p0", loThread.LeafID))
        Assert.Equal(1, Count("Message", "1 = 1"))
    End Sub

    <Fact>
    Public Sub FailedDeleteLandsInVErr()
        Dim loDoc As VMsgDocument = NewDocument("Thread start", 0)
        Dim loThread As VThread = New VThread().GetThreadById(loDoc.Thread.LeafID)
        clsMsgCommon.BeginTransaction()
        ' With the table renamed, Delete fails with code 6040. The rollback then brings the table
        ' and its one thread row back.
        Sql("ALTER TABLE Message_Thread RENAME TO Message_Thread_Away")
        loThread.Delete()
        clsMsgCommon.RollBackTransaction(ModVariables.mbIsTransactionOn)
        Assert.Equal(6040L, loThread.VErr.Code)
        Assert.Equal(clsFunctions.GetErrorMessage(6040), loThread.VErr.Description)
        Assert.Equal(1, Count("Message_Thread", "1 = 1"))
    End Sub
End Class
