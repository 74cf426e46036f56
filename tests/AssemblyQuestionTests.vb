''' <summary>
''' Tests VMsgQueryLAQ. Questions made through NewLAQ are read back by id, updated, found by letter
''' number, listed under tehsil, house, session, year, reply, rating and sort options, and deleted.
''' A plain document is created alongside so the lists are seen to leave it out. The second test
''' checks that a list filter throws ArgumentException for a value list that is not comma-separated
''' numbers or quoted text.
''' </summary>
Public Class AssemblyQuestionTests
    Inherits DbTest

    Private Shared Function NewLAQ(ByVal psLetterNo As String, ByVal piTehsil As Integer, ByVal piHouse As Integer,
                                   ByVal pbtSession As Byte, ByVal piYear As Integer, ByVal pbIsReply As Boolean) As VMsgQueryLAQ
        Dim loLAQ As New VMsgQueryLAQ With {.Subject = "Question " & psLetterNo, .LAQNo = "LAQ-" & psLetterNo, .LetterNo = psLetterNo,
                                            .TehsilCode = piTehsil, .HouseNo = piHouse, .SessionType = pbtSession, .LAQYear = piYear,
                                            .IsReply = pbIsReply, .QueryDate = #3/1/2024#, .SourceMemberNames = "Member", .Section_Desk = "Desk 4"}
        ' A set VErr fails the test at once, before the question is used.
        loLAQ.CreateLAQByType(1, 2)
        Assert.Null(loLAQ.VErr)
        Return loLAQ
    End Function

    <Fact>
    Public Sub AssemblyQuestionsAreCreatedReadUpdatedListedFoundAndDeleted()
        Dim loFirst As VMsgQueryLAQ = NewLAQ("L/1", 11, 1, 1, 2023, False)
        Dim loSecond As VMsgQueryLAQ = NewLAQ("L/2", 12, 2, 2, 2024, True)
        NewDocument("Not a question", 0)

        Dim loRead As VMsgQueryLAQ = New VMsgQueryLAQ().GetLAQById(loSecond.LeafID)
        Assert.Equal({"Question L/2", "LAQ-L/2", "L/2", "Desk 4"}, {loRead.Subject, loRead.LAQNo, loRead.LetterNo, loRead.Section_Desk})
        Assert.Equal({12, 2, 2, 2024}, {loRead.TehsilCode, loRead.HouseNo, CInt(loRead.SessionType), loRead.LAQYear})
        Assert.True(loRead.IsReply)
        ' An id with no question is expected to give Nothing.
        Assert.Null(New VMsgQueryLAQ().GetLAQById(99))

        loRead.TehsilCode = 13
        loRead.LetterNo = "L/2-A"
        loRead.Update()
        Assert.Null(loRead.VErr)
        Dim loStored As VMsgQueryLAQ = New VMsgQueryLAQ().GetLAQById(loSecond.LeafID)
        Assert.Equal({13, 2024}, {loStored.TehsilCode, loStored.LAQYear})
        ' After the letter number changes to "L/2-A", the question's thread is found by the new
        ' number, and the old number gives 0.
        Assert.Equal(loSecond.Thread.LeafID, VMsgQueryLAQ.GetThreadIdByLetterNo("L/2-A"))
        Assert.Equal(0, VMsgQueryLAQ.GetThreadIdByLetterNo("L/2"))

        Dim loList As New VMsgQueryLAQ
        Assert.Equal({loFirst.LeafID, loSecond.LeafID}, MsgIds(loList.GetMessageLAQ()))
        ' A filter list may mix numbers and quoted text: "13, '14'" matches the second question,
        ' whose tehsil is now 13.
        Assert.Equal({loSecond.LeafID}, MsgIds(loList.GetMessageLAQ(psTehsilCode:="13, '14'")))
        Assert.Equal({loFirst.LeafID}, MsgIds(loList.GetMessageLAQ(psHouseNo:="1", psSessionType:="1")))
        Assert.Equal({loFirst.LeafID}, MsgIds(loList.GetMessageLAQ(psLAQYear:="2022,2023")))
        Assert.Equal({loSecond.LeafID}, MsgIds(loList.GetMessageLAQ(piIsReply:=1)))
        Sql("UPDATE Message SET Rating = 4 WHERE MsgId = @p0", loFirst.LeafID)
        Assert.Equal({loFirst.LeafID}, MsgIds(loList.GetMessageLAQ(piRating:=4)))
        ' Lists the MsgIds sorted by Msg.MsgId in the given direction, so the two asserts check
        ' both orders.
        Dim lfSorted = Function(pbAscending As Boolean) loList.GetMessageLAQ(psSortBy:="Msg.MsgId", pbSortAscending:=pbAscending).Rows.Cast(Of DataRow).Select(Function(r) CInt(r("MsgId")))
        Assert.Equal({loFirst.LeafID, loSecond.LeafID}, lfSorted(True))
        Assert.Equal({loSecond.LeafID, loFirst.LeafID}, lfSorted(False))

        loFirst.Delete()
        Assert.Null(loFirst.VErr)
        Assert.Equal({loSecond.LeafID}, MsgIds(loList.GetMessageLAQ()))
        Assert.Equal(0, Count("Message$Query", "QryId = @p0", loFirst.LeafID))
    End Sub

    <Fact>
    Public Sub AssemblyQuestionListRefusesAListThatIsNotNumbersOrQuotedText()
        NewLAQ("L/1", 11, 1, 1, 2023, False)
        Dim loList As New VMsgQueryLAQ
        ' Each value breaks the list form: a parenthesised clause, an empty item, and two quoted
        ' items with no comma between them.
        For Each lsList As String In {"11) OR (1=1", "11,,12", "'a' 'b'"}
            Assert.Throws(Of ArgumentException)(Function() loList.GetMessageLAQ(psTehsilCode:=lsList))
        Next
    End Sub
End Class
