''' <summary>
''' Tests VMsgBug. Bugs made through NewBug are read by id and by number, updated by two readers of
''' the same bug, listed with state, category and rating filters, and deleted. The second test
''' checks that the list filters throw ArgumentException for a value that is neither a number nor
''' quoted text. A plain document is created first so the lists are seen to leave it out.
''' </summary>
Public Class BugTests
    Inherits DbTest

    Private Shared Function NewBug(ByVal psSubject As String, ByVal penState As clsMsgCommon.MsgState, ByVal plCategory As Long) As VMsgBug
        Dim loBug As New VMsgBug With {.Subject = psSubject, .State = penState, .CategoryId = plCategory, .Status = "Open",
                                       .Goal = "Fix " & psSubject, .AssignDate = #6/1/2024#, .ExpectedResolution = 5}
        loBug.CreateBugByType(clsMsgCommon.MsgType.Bug, 0)
        Assert.Null(loBug.VErr)
        Return loBug
    End Function

    <Fact>
    Public Sub BugsAreCreatedReadUpdatedListedAndDeleted()
        NewDocument("Not a bug", 0)
        Dim loFirst As VMsgBug = NewBug("Crash", clsMsgCommon.MsgState.UnderReview, 8)
        Dim loSecond As VMsgBug = NewBug("Typo", clsMsgCommon.MsgState.Approved, 9)

        Dim loRead As VMsgBug = New VMsgBug().GetBugById(loSecond.LeafID)
        Assert.Equal({"Typo", "Open", "Fix Typo"}, {loRead.Subject, loRead.Status, loRead.Goal})
        Assert.Equal(#6/1/2024#, loRead.AssignDate)
        ' With 1 as the second argument, the first argument is matched as the bug's Number.
        Assert.Equal(loSecond.LeafID, New VMsgBug().GetBugById(loRead.Number, 1).LeafID)
        ' An id with no bug is expected to give Nothing.
        Assert.Null(New VMsgBug().GetBugById(99))

        ' Two callers change different fields of one bug: each update writes only its own field.
        Dim loOther As VMsgBug = New VMsgBug().GetBugById(loSecond.LeafID)
        loRead.Status = "Closed"
        loRead.Update()
        loOther.Goal = "Reword"
        loOther.ActualDuration = 3
        ' loOther still holds Status "Open". The stored bug is expected to keep "Closed" from the
        ' first update and take "Reword" and duration 3 from this one.
        loOther.Update()
        Assert.Null(loOther.VErr)
        Assert.Equal(0, Count("Message_History", "1 = 1"))
        Dim loStored As VMsgBug = New VMsgBug().GetBugById(loSecond.LeafID)
        Assert.Equal({"Closed", "Reword"}, {loStored.Status, loStored.Goal})
        Assert.Equal(3L, loStored.ActualDuration)

        Assert.Equal({loFirst.LeafID, loSecond.LeafID}, MsgIds(VMsgBug.GetMessageBug()))
        ' "3, '9'" mixes a number and quoted text and is expected to match only the second bug,
        ' which was made Approved.
        Assert.Equal({loSecond.LeafID}, MsgIds(VMsgBug.GetMessageBug(psState:="3, '9'")))
        ' Category 8 is in the list "8,10", and with state "1" only the first bug, made
        ' UnderReview, remains.
        Assert.Equal({loFirst.LeafID}, MsgIds(VMsgBug.GetMessageBug(psCategoryID:="8,10", psState:="1")))
        Sql("UPDATE Message SET Rating = 4 WHERE MsgId = @p0", loSecond.LeafID)
        Assert.Equal({loSecond.LeafID}, MsgIds(VMsgBug.GetMessageBug(piRating:=4)))

        loFirst.Delete()
        Assert.Null(loFirst.VErr)
        Assert.Equal({loSecond.LeafID}, MsgIds(VMsgBug.GetMessageBug()))
        ' Delete is expected to remove the bug's Message row, not only its bug row.
        Assert.Equal(0, Count("Message", "MsgId = @p0", loFirst.LeafID))
    End Sub

    <Fact>
    Public Sub BugListRefusesAValueThatIsNeitherNumberNorQuotedText()
        NewBug("Crash", clsMsgCommon.MsgState.UnderReview, 8)
        Assert.Throws(Of ArgumentException)(Function() VMsgBug.GetMessageBug(psState:="1) OR (1=1"))
        Assert.Throws(Of ArgumentException)(Function() VMsgBug.GetMessageBug(psCategoryID:="'8' OR 'a'='a'"))
    End Sub
End Class
