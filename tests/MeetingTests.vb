''' <summary>
''' Creates meetings through CreateMeetingByType and checks that GetMessageMeetings filters them by
''' message type, state list and creation time. It also checks that a state list holding anything
''' other than plain literals raises ArgumentException.
''' </summary>
Public Class MeetingTests
    Inherits DbTest

    Private Shared Function NewMeeting(ByVal psSubject As String, ByVal pbtType As Byte, ByVal penState As clsMsgCommon.MsgState,
                                       ByVal pdtCreated As Date) As Integer
        Dim loMeeting As New VMsgMeeting With {.Subject = psSubject, .State = penState,
                                               .CreationDate = pdtCreated, .MsgBody = "Agenda"}
        loMeeting.CreateMeetingByType(pbtType, 0)
        Assert.Null(loMeeting.VErr)
        Return loMeeting.LeafID
    End Function

    <Fact>
    Public Sub MeetingsAreCreatedAndListedByTypeStateAndDate()
        Dim liFirst As Integer = NewMeeting("Review", 9, clsMsgCommon.MsgState.UnderReview, #2/1/2024 10:00#)
        Dim liSecond As Integer = NewMeeting("Hearing", 9, clsMsgCommon.MsgState.Closed, #2/15/2024 10:00#)
        NewDocument("Not a meeting", 0)
        Dim loMeetings As New VMsgMeeting

        Assert.Equal({liFirst, liSecond}, MsgIds(loMeetings.GetMessageMeetings(piMsgTypId:=9)))
        ' The state list may quote its values, as in '11'; only the closed second meeting matches.
        Assert.Equal({liSecond}, MsgIds(loMeetings.GetMessageMeetings(9, 0, "10, '11'")))
        Assert.Equal({liFirst}, MsgIds(loMeetings.GetMessageMeetings(9, pdtFromDate:=#2/1/2024 10:00#, pdtToDate:=#2/14/2024#)))
        ' Starting at 10:01 excludes the meeting created at 10:00 that day, so this lower bound
        ' compares the time of day.
        Assert.Equal({liSecond}, MsgIds(loMeetings.GetMessageMeetings(9, pdtFromDate:=#2/1/2024 10:01#)))
        Assert.Equal("Agenda", CStr(loMeetings.GetMessageMeetings(9).Rows(0)("messagebody")))
    End Sub

    <Fact>
    Public Sub StateListThatIsNotPlainLiteralsIsRefused()
        Dim loMeetings As New VMsgMeeting
        ' An operator, a comment mark and an unclosed quote must each be refused.
        For Each lsState As String In {"1 OR 1=1", "1--", "'open"}
            Assert.Throws(Of ArgumentException)(Function() loMeetings.GetMessageMeetings(psState:=lsState))
        Next
    End Sub
End Class
