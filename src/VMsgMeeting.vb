' Handles meeting messages, which are class 6, subclass 1. The constructor stamps those IDs.
' CreateMeetingByType sets the type and subtype, then creates the message and commits through
' clsMsgCommon, or rolls back on failure. GetMessageMeetings builds a filtered SQL query over the
' Message table. Creation errors are logged and reported through VErr rather than rethrown. The
' State filter is checked by IsLiteralList before being spliced into the SQL text.
Imports CoServer
Public Class VMsgMeeting
    Inherits Message
    Implements IDisposable


    ''' <summary>
    ''' Stays Nothing unless a creation fails; it is then set to a VError with code 1 and is not
    ''' cleared by a later success.
    ''' </summary>
    Public VErr As VError

    Public Sub New()
        ClassID = 6
        SubClassID = 1
        TypeID = 0
        SubTypeID = 0
    End Sub

#Region "Interface Functions"

    Public Sub Dispose() Implements IDisposable.Dispose
        GC.SuppressFinalize(Me)
    End Sub

    Public Sub CreateMeetingByType(ByVal pbtType As Byte, ByVal pbtSubType As Byte)
        'creates a meeting of the given type
        Me.TypeID = pbtType
        Me.SubTypeID = pbtSubType

        Try
            Me.CreateMessage()
            clsMsgCommon.CommitTransaction(mbIsTransactionOn)
            Exit Sub

        Catch ex As Exception
            RALNETEC.DataAccess.clsFunctions.ErrorLog(Today, _
                                             "Message", _
                                             "VMsgMeeting", _
                                             "Create Meeting", _
                                             ex.Message)
            clsMsgCommon.RollBackTransaction(mbIsTransactionOn)

            ' The exception is swallowed here, so callers must inspect VErr after calling to
            ' detect failure.
            VErr = New VError()
            VErr.SetErrorMsg(1, GetErrorMessage(1))
            Exit Sub
        Finally

        End Try
    End Sub
    ''' <summary>
    ''' Each argument left at its default (-1, empty string, or 1/1/1900) adds no condition, so
    ''' 1/1/1900 itself can never be used as a date bound.
    ''' </summary>
    Public Function GetMessageMeetings(Optional ByVal piMsgTypId As Integer = -1, _
                                       Optional ByVal piMsgSubTypId As Integer = -1, _
                                       Optional ByVal psState As String = "", _
                                       Optional ByVal pdtFromDate As Date = #1/1/1900#, _
                                       Optional ByVal pdtToDate As Date = #1/1/1900# _
                                       ) As DataTable
        Dim lsSQL As String
        lsSQL = "SELECT Msg.MsgId,Msg.ThreadId, Msg.Subject, Msg.State, Msg.AlarmSent " & vbNewLine & _
                ",Msg.Rating , Msg.CategoryId, Msg.MsgMedium, Msg.MsgPriority " & vbNewLine & _
                ", Msg.MsgCreateDt, Msg.LastAccessed, Msg.Resolved, Msg.messagebody " & vbNewLine & _
                "FROM Message Msg " & vbNewLine & _
                "WHERE MsgClsId = 6 AND MsgSubClsId = 1 " & vbNewLine
        If piMsgTypId <> -1 Then
            lsSQL &= " AND Msg.MsgTypId = " & piMsgTypId
        End If
        If piMsgSubTypId <> -1 Then
            lsSQL &= " AND Msg.MsgSubTypId = " & piMsgSubTypId
        End If
        If psState <> "" Then
            If Not IsLiteralList(psState) Then
                Throw New ArgumentException("State must be a comma-separated list of literal values.", "psState")
            End If
            ' psState is inserted verbatim, for example "'Open','Closed'" or "1, 2", which is why
            ' it must pass IsLiteralList first.
            lsSQL &= " AND Msg.State IN (" & psState & ") "
        End If
        If pdtFromDate <> #1/1/1900# Then
            lsSQL &= " AND Msg.MsgCreateDt >= " & RALNETEC.DataAccess.clsFunctions.GetQuote(pdtFromDate, False)
        End If
        If pdtToDate <> #1/1/1900# Then
            lsSQL &= " AND Msg.MsgCreateDt <= " & RALNETEC.DataAccess.clsFunctions.GetQuote(pdtToDate, False)
        End If

        ' Only the first table of the returned data set is used.
        GetMessageMeetings = RALNETEC.DataAccess.clsDataAccessFunctions.GetData(lsSQL, "", Nothing, "DataSource").Tables(0)
    End Function

    Private Shared Function IsLiteralList(ByVal psList As String) As Boolean
        'accepts only numeric and single-quoted string literals separated by commas
        Dim lbInQuote As Boolean = False
        Dim i As Integer = 0
        ' Inside quotes any character is allowed, and a doubled quote is an escaped quote skipped
        ' by advancing i once more. Outside quotes only digits, whitespace, commas, dots and
        ' single hyphens pass; "--" would start a SQL comment and is rejected.
        While i < psList.Length
            Dim c As Char = psList(i)
            If lbInQuote Then
                If c = "'"c Then
                    If i + 1 < psList.Length AndAlso psList(i + 1) = "'"c Then
                        i += 1
                    Else
                        lbInQuote = False
                    End If
                End If
            ElseIf c = "'"c Then
                lbInQuote = True
            ElseIf c = "-"c Then
                If i + 1 < psList.Length AndAlso psList(i + 1) = "-"c Then
                    Return False
                End If
            ElseIf Not ((c >= "0"c AndAlso c <= "9"c) OrElse Char.IsWhiteSpace(c) OrElse c = ","c OrElse c = "."c) Then
                Return False
            End If
            i += 1
        End While
        ' Trace "'it''s'": the quote opens at 0, the doubled quote at 3 is skipped, and the quote
        ' at 6 closes it, so True. An unterminated "'abc" is rejected.
        Return Not lbInQuote
    End Function

#End Region
End Class
