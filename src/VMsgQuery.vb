' Persists a query-type message as three pieces: the base Message record, a Message$Query row
' holding the IsReply flag, and Message$Query_State rows that track each responder's Locked and
' Replied flags. It also has read methods that build filtered SQL for lists and single records.
' Create, Update and Delete each run the base operation first and then the query-specific step,
' which writes or removes the rows keyed by LeafID. Responder rows come first from the cached
' QueryState table and then from the message's flow targets, which are added only when missing.
' Read methods append optional filters, where -1, an empty string or #1/1/1900# means no filter.
Option Explicit On

Imports RALNETEC.DataAccess

Partial Public Class VMsgQuery
    Inherits Message
    Implements IDisposable

    ''' <summary>
    ''' Set by the caller after it edits responder state; UpdateQueryWithNoTransaction then rewrites
    ''' the responders, as it does when the base StateChanged flag is set.
    ''' </summary>
    Private mbQueryStateChanged As Boolean
    ''' <summary>
    ''' Cache behind QueryState. It stays Nothing until the property is first read or set, and
    ''' CreateResponders and UpdateResponders do nothing while it is Nothing.
    ''' </summary>
    Private mQueryState As DataTable

    Private mbIsReply As Boolean
    Public VErr As CoServer.VError

    Public Sub New()
        ' These class ids match the MsgClsId = 6 AND MsgSubClsId = 1 condition used by the list
        ' queries below, so a saved instance is found by them.
        ClassID = 6
        SubClassID = 1
        TypeID = 0
        SubTypeID = 0
    End Sub

    Public Sub Dispose() Implements System.IDisposable.Dispose
        ' Only suppresses finalization; no resources are released here.
        GC.SuppressFinalize(Me)
    End Sub

    '---------------------------------------------------------------------
    ' Method: Property IsReply(Set/Get)
    ' Inputs:
    '	vData: Boolean
    ' Returns:
    '		Boolean
    '---------------------------------------------------------------------
    Public Property IsReply() As Boolean
        Get
            IsReply = mbIsReply
        End Get
        Set(ByVal vData As Boolean)
            mbIsReply = vData
        End Set
    End Property

    '---------------------------------------------------------------------
    ' Method: Property QueryState(Get/Set)
    ' Purpose:
    '   Gets the query state details of the responders for the message.
    ' Inputs:
    '	vData: DataTable of query state
    ' Returns:
    '		DataTable
    '---------------------------------------------------------------------
    Public Property QueryState() As DataTable
        Get
            Dim lsSql As String

            ' Loads at most once per instance; later reads return the same table, including any
            ' rows the caller edited, until the setter replaces it.
            If mQueryState Is Nothing Then
                ' With LeafID 0 there is no stored query yet, so an empty table with no columns is
                ' cached instead of running a query.
                If LeafID = 0 Then
                    mQueryState = New DataTable
                Else
                    mQueryState = New DataTable
                    lsSql = "SELECT ResponderClsId, ResponderSubClsId, ResponderId, "
                    lsSql = lsSql & " Locked, Replied FROM Message$Query_State "
                    lsSql = lsSql & " WHERE QryId = " & LeafID

                    ' The selected column names are the ones CreateResponders reads back from each
                    ' row, so a table given to the setter must use the same names.
                    mQueryState = clsDataAccessFunctions.GetData(lsSql, "", Nothing, "DataSource").Tables(0)
                End If
            End If
            Return mQueryState
        End Get

        Set(ByVal vData As DataTable)
            mQueryState = vData
        End Set
    End Property

    Public Property QueryStateChanged() As Boolean
        Get
            Return mbQueryStateChanged
        End Get
        Set(ByVal value As Boolean)
            mbQueryStateChanged = value
        End Set
    End Property

    Sub CreateQuery()
        Try
            ' The base message is created first, so LeafID holds the message id when the query
            ' rows are inserted.
            CreateMessage()
            CreateQueryWithNoTransaction()
        Catch e As Exception
            ' Re-raises through Err with the error number of the caught failure.
            Err.Raise(Err.Number)
        Finally
        End Try
    End Sub

    Protected Sub CreateQueryWithNoTransaction()
        Dim lsSql As String

        lsSql = "INSERT INTO Message$Query( " & _
            "QryId,IsReply  ) " & _
            "VALUES( " & _
            LeafID & _
            ", " & clsMsgCommon.GetBoolVal(IsReply) & " )"

        ' The Message$Query row is keyed by the same LeafID that later keys the responder rows.
        clsDataAccessFunctions.AddData(lsSql, "Message$Query", "DataSource")
        ' Runs before PopulateResponders so that responders already in QueryState keep their own
        ' Locked and Replied values. The NOT EXISTS check there then skips them instead of
        ' inserting a second row with zeros.
        CreateResponders()

        ' Create a corresponding query state record for every recipient 
        PopulateResponders(LeafID)
    End Sub

    Private Sub CreateResponders()

        On Error GoTo ErrHand

        Dim lyRow As DataRow
        Dim lsSql As String
        Dim lsQryId As String

        ' Checks the field, not the property, so nothing is written unless QueryState was read or
        ' set earlier.
        If Not mQueryState Is Nothing Then
            ' Every row adds one INSERT ending in a line break. For example, two responder rows
            ' give a two-statement batch sent in one AddData call.
            lsSql = "" ' to accumalate the INSERT statements

            lsQryId = LeafID

            ' ---------------------------------------
            ' Insert a record in Message$Query_State
            ' for every responder
            ' ---------------------------------------
            For Each lyRow In QueryState.Rows

                ' Insert the initial values in the Message$Query_State
                lsSql = lsSql & "INSERT INTO Message$Query_State(" & _
                    "QryId, " & _
                    "ResponderClsId, ResponderSubClsId, ResponderId, " & _
                    "Locked, Replied) VALUES (" & _
                    lsQryId & ", " & _
                    "" & _
                    lyRow("ResponderClsId") & ", " & _
                    CStr(lyRow("ResponderSubClsId")) & ", " & _
                    CStr(lyRow("ResponderId")) & ", " & _
                    clsMsgCommon.GetBoolVal(CBool(lyRow("Locked"))) & ", " & _
                    clsMsgCommon.GetBoolVal(CBool(lyRow("Replied"))) & ")" & vbCrLf
            Next
            ' Was there any update SQL's ?
            If Trim(lsSql) <> "" Then
                ' An empty table leaves the text blank, so no call is made.
                clsDataAccessFunctions.AddData(lsSql, "Message$Query_State", "DataSource")
            End If
        End If
        Exit Sub

ErrHand:
        ' Any failure while building or sending the batch is reported as error 5, and the original
        ' error number is lost.
        Err.Raise(5)
    End Sub

    Private Sub DeleteResponders()

        On Error GoTo ErrHand

        Dim lsSql As String

        ' Delete all Message$Query_State corresponding to message record
        lsSql = "DELETE FROM Message$Query_State WHERE QryId = " & LeafID

        ' Clears every responder row of this query whatever its Locked or Replied state; errors
        ' are reported as error 4.
        clsDataAccessFunctions.DeleteData(lsSql, "DataSource")
        Exit Sub

ErrHand:
        Err.Raise(4)
    End Sub

    Private Sub UpdateResponders()

        On Error GoTo ErrHand

        If Not mQueryState Is Nothing Then
            ' Delete-then-insert makes the stored rows an exact copy of the cached table,
            ' including removals. Rows from flow targets that are not in the table are gone
            ' afterwards, since this path does not call PopulateResponders again.
            DeleteResponders()
            CreateResponders()
        End If

        Exit Sub

ErrHand:
        ' Errors raised by the two calls above reach this handler and are reported as error 2.
        Err.Raise(2)
    End Sub

    ''' <summary>
    ''' Adds one row per flow target of the given message, starting with Locked and Replied at 0.
    ''' The NOT EXISTS check on the full responder key means a second call adds nothing and rows
    ''' already written from QueryState are kept.
    ''' </summary>
    Public Sub PopulateResponders(ByVal plMsgId As Long)
        Dim lsSql As String

        ' Responders are populated from Message_Flow_Target only.
        lsSql = "Insert Into Message$Query_State(QryId, ResponderClsId, ResponderSubClsId, ResponderId, Locked, Replied)" & vbCrLf & _
               "Select MT.MsgId, MT.TargetClsId, MT.TargetSubClsId, MT.TargetId, 0, 0" & vbCrLf & _
               "From Message_Flow_Target MT" & vbCrLf & _
               "Where MT.MsgId = " & CStr(plMsgId) & vbCrLf & _
               "AND not exists(Select 1 from Message$Query_State Where QryId = " & CStr(plMsgId) & vbCrLf & _
               "AND ResponderClsId = MT.TargetClsId" & vbCrLf & _
               "AND ResponderSubClsId = MT.TargetSubClsId" & vbCrLf & _
               "AND ResponderId = MT.TargetId)" & vbCrLf
        clsDataAccessFunctions.AddData(lsSql, "Message$Query_State", "DataSource")
    End Sub

    Public Overrides Sub Update()

        Try
            ' The base record is updated first, so StateChanged still reflects the base state when
            ' the next step decides whether to rewrite responders.
            MyBase.Update()
            UpdateQueryWithNoTransaction()
        Catch e As Exception
            Err.Raise(Err.Number)
        Finally
        End Try

    End Sub

    Protected Sub UpdateQueryWithNoTransaction()

        Dim lsSql As String

        Try
            lsSql = "UPDATE Message$Query SET "

            ' Responder rows are rewritten only when the state or the responder state is flagged as changed.
            If StateChanged Or QueryStateChanged Then
                ' Either flag triggers a full rewrite of the responder rows from the cached table.
                ' QueryStateChanged is not reset here, so it stays set for later updates.
                UpdateResponders()
            End If

            lsSql = lsSql & "IsReply = " & clsMsgCommon.GetBoolVal(IsReply) & ", "
            ' Trim removes the trailing space, so the text always ends in a comma at the check
            ' below.
            lsSql = Trim(lsSql)

            If Right(lsSql, 1) = "," Then
                ' With LeafID 42 the text "UPDATE Message$Query SET IsReply = x, " becomes
                ' "...IsReply = x" and then "...IsReply = x WHERE QryId = 42". The WHERE is
                ' appended only inside this branch.
                lsSql = Left(lsSql, Len(lsSql) - 1)
                lsSql = lsSql & " WHERE QryId = " & LeafID
            End If
            clsDataAccessFunctions.UpdateData(lsSql, "DataSource")

        Catch e As Exception
            Err.Raise(Err.Number)
        Finally
        End Try

    End Sub

    Public Overrides Sub Delete()

        Try
            ' The base message is deleted before the query and responder rows, in the same order
            ' as Create but with Update's base-first pattern.
            MyBase.Delete()
            DeleteWithQryNoTransaction()
        Catch e As Exception
            Err.Raise(Err.Number)
        Finally
        End Try

    End Sub

    Protected Sub DeleteWithQryNoTransaction()
        Dim lsSql As String

        ' Responder rows go first, then the Message$Query row for the same LeafID.
        DeleteResponders()

        lsSql = "DELETE FROM Message$Query WHERE QryId = " & LeafID
        clsDataAccessFunctions.DeleteData(lsSql, "DataSource")
    End Sub

    ''' <summary>
    ''' Builds and returns a new instance rather than filling Me, so it can be called on any
    ''' instance; it returns Nothing when no Message$Query row has that id.
    ''' </summary>
    Public Function GetQueryById(ByVal piLeafId As Integer) As VMsgQuery
        Dim lsSql As String
        Dim lyData As New DataTable
        Dim lyQry As VMsgQuery

        ' The inner join requires both a Message$Query row and a Message row with the same id.
        lsSql = IniSql & " FROM Message$Query MsgQry " & _
                "INNER JOIN Message Msg ON MsgQry.QryId = Msg.MsgId "
        lsSql = lsSql & " WHERE QryId=" & piLeafId
        lyData = clsDataAccessFunctions.GetData(lsSql, "", Nothing, "DataSource").Tables(0)

        With lyData
            If (.Rows.Count <> 0) Then
                lyQry = New VMsgQuery
                ' Only the first row is mapped. IniSql supplies exactly the columns IniQry reads.
                IniQry(lyQry, lyData.Rows(0))

                Return lyQry
            Else
                Return Nothing
            End If
        End With

    End Function

    Public Function GetMessageQueries(Optional ByVal piMsgTypId As Integer = -1 _
                                      , Optional ByVal piMsgSubTypId As Integer = -1 _
                                      , Optional ByVal piSrcClsId As Integer = -1 _
                                      , Optional ByVal plSrcId As Integer = -1 _
                                      , Optional ByVal piTargetClsId As Integer = -1 _
                                      , Optional ByVal piTargetSubClsId As Integer = -1 _
                                      , Optional ByVal plTargetId As Integer = -1 _
                                      , Optional ByVal psState As String = "" _
                                      , Optional ByVal psOriginatorActive As String = "" _
                                      , Optional ByVal psResponderActive As String = "" _
                                      , Optional ByVal piRating As Integer = -1 _
                                      , Optional ByVal piPriority As Integer = -1 _
                                      , Optional ByVal psSortBy As String = "" _
                                      , Optional ByVal pbSortAscending As Boolean = True _
                                      , Optional ByVal psCategoryID As String = "" _
                                      , Optional ByVal pdtFromDate As Date = #1/1/1900# _
                                      , Optional ByVal pdtToDate As Date = #1/1/1900# _
                                      , Optional ByVal psMsgCategoryType As String = "" _
                                      , Optional ByVal psDeptIDs As String = "") As DataTable

        Dim lsSql As String

        ' The inner join to Message$Bug drops messages without a bug row. The left join to
        ' Message_Flow_Target yields one row per target, so a message with three targets appears
        ' three times, and one with no target appears once with null target columns.
        lsSql = "SELECT Msg.MsgId,Msg.ThreadId, Msg.Subject, Msg.State, Msg.AlarmSent " & vbCrLf & _
                ",Msg.Rating , Msg.CategoryId, Msg.MsgMedium, Msg.MsgPriority " & vbCrLf & _
                ", Msg.MsgCreateDt, Msg.Resolved " & vbCrLf & _
                ",MsgBug.MsgNumber, MsgBug.AssignDate, MsgBug.ExpectedResolution " & vbCrLf & _
                ",MsgBug.ActualDuration, MsgBug.Frequency,MsgBug.OS,MsgBug.Status,MsgBug.Goal " & vbCrLf & _
                ",OC.CategoryID,OC.CategoryName,OC.CategoryShortName,OC.Description " & vbCrLf & _
                ",OC.ParentID,OC2.CategoryName AS ParentCategoryName,OC.OrgID " & vbCrLf & _
                ",CM.DeptID,CM.Severity,CM.Nature " & vbCrLf & _
                ",MT.TargetClsId,MT.TargetSubClsId,MT.TargetId, MT.IResponderActive, MT.ResponderActive, MT.TargetType " & vbCrLf & _
                "FROM Message Msg " & vbCrLf & _
                "INNER JOIN Message$Bug MsgBug ON Msg.MsgId = MsgBug.BugId" & vbCrLf & _
                "LEFT OUTER JOIN CategoryMapping CM ON Msg.CategoryId = CM.CategoryID " & vbCrLf & _
                "LEFT OUTER JOIN ObjectCategory OC ON CM.CategoryID = OC.CategoryID " & vbCrLf & _
                "LEFT OUTER JOIN ObjectCategory OC2 ON OC.ParentID = OC2.CategoryID " & vbCrLf & _
                "LEFT OUTER JOIN Message_Flow_Target MT ON Msg.MsgID = MT.MsgID " & vbCrLf & _
                "WHERE MsgClsId = 6 AND MsgSubClsId = 1 " & vbCrLf


        If piMsgTypId <> -1 Then
            lsSql = lsSql & " AND Msg.MsgTypId = " & piMsgTypId
        End If
        If piMsgSubTypId <> -1 Then
            lsSql = lsSql & " AND Msg.MsgSubTypId = " & piMsgSubTypId
        End If
        If piSrcClsId <> -1 Then
            lsSql = lsSql & " AND Msg.MsgSrcClsId = " & piSrcClsId
        End If
        If plSrcId <> -1 Then
            lsSql = lsSql & " AND Msg.MsgSrcId = " & plSrcId
        End If
        If piTargetClsId <> -1 Then
            ' A filter on an MT column drops the null-target rows produced by the left join.
            lsSql = lsSql & " AND MT.TargetClsId = " & piTargetClsId
        End If
        If piTargetSubClsId <> -1 Then
            lsSql = lsSql & " AND MT.TargetSubClsId = " & piTargetSubClsId
        End If
        If plTargetId <> -1 Then
            lsSql = lsSql & " AND MT.TargetId = " & plTargetId
        End If
        If psState <> "" Then
            ' State, originator, category and department lists pass through GetIdList, so only
            ' digits, commas and spaces reach the IN list.
            lsSql = lsSql & " AND Msg.State IN (" & GetIdList(psState) & ") "
        End If
        If psOriginatorActive <> "" Then
            lsSql = lsSql & " AND Msg.OriginatorActive IN (" & GetIdList(psOriginatorActive) & ") "
        End If
        If psResponderActive <> "" Then
            ' Responder-active and bug category lists are formatted by clsFunctions.GetQuoteForIn
            ' rather than GetIdList.
            lsSql &= " AND MT.ResponderActive IN (" & clsFunctions.GetQuoteForIn(psResponderActive) & ") "
        End If
        If piRating <> -1 Then
            lsSql = lsSql & " AND Msg.Rating = " & piRating
        End If
        If piPriority <> -1 Then
            lsSql = lsSql & " AND Msg.MsgPriority = " & piPriority
        End If
        If psCategoryID <> "" Then
            lsSql = lsSql & " AND Msg.CategoryId IN (" & GetIdList(psCategoryID) & ") "
        End If

        ' #1/1/1900# means an open bound; each date is compared on its own, so either end can be
        ' left open.
        If (pdtFromDate <> #1/1/1900#) Then
            lsSql = lsSql & " AND Msg.MsgCreateDt >= " & clsFunctions.GetQuote(pdtFromDate, False)
        End If
        If (pdtToDate <> #1/1/1900#) Then
            lsSql = lsSql & " AND Msg.MsgCreateDt <= " & clsFunctions.GetQuote(pdtToDate, False)
        End If

        If psMsgCategoryType <> "" Then
            lsSql = lsSql & " AND MsgBug.Category IN (" & clsFunctions.GetQuoteForIn(psMsgCategoryType) & ") "
        End If

        If psDeptIDs <> "" Then
            lsSql = lsSql & " AND CM.DeptID IN (" & GetIdList(psDeptIDs) & ") "
        End If

        If psSortBy <> "" Then
            ' DESC is added only when a sort column is given; without psSortBy the row order is
            ' whatever the database returns.
            lsSql = lsSql & " Order By " & psSortBy
            If pbSortAscending = False Then lsSql = lsSql & " DESC "
        End If

        Return clsDataAccessFunctions.GetData(lsSql, "", Nothing, "DataSource").Tables(0)

    End Function

    ' Keeps only the digits, commas and spaces of a list of numeric ids.
    Private Shared Function GetIdList(ByVal psList As String) As String
        ' For example, "1, 2;x3" gives "1, 23": the semicolon and the letter are dropped, and the
        ' digits either side of them join.
        Dim lsResult As String = ""
        Dim lcChar As Char

        For Each lcChar In psList
            If Char.IsDigit(lcChar) Or lcChar = ","c Or lcChar = " "c Then
                lsResult = lsResult & lcChar
            End If
        Next
        Return lsResult
    End Function

    Private ReadOnly Property IniSql() As String
        Get
            ' Shared by GetQueryById. The column names must match the ones IniQry reads from the
            ' row.
            Return "SELECT Msg.MsgClsId, Msg.MsgSubClsId, Msg.MsgTypId, Msg.MsgSubTypId " & _
                    ",MsgQry.QryId, MsgQry.IsReply, Msg.ThreadId, Msg.Subject, " & _
                    "Msg.State, Msg.AlarmSent, Msg.Rating, " & _
                    " Msg.CategoryId, Msg.MsgSrcClsId, Msg.MsgSrcId, " & _
                    " Msg.PrevMsgId, Msg.MsgMedium, " & _
                    " Msg.MsgPriority, Msg.MsgCreateDt, " & _
                    " Msg.Resolved, Msg.OriginatorActive, " & _
                    " Msg.MessageBody "
        End Get
    End Property

    Private Sub IniQry(ByVal ayQry As VMsgQuery, ByVal pyDRow As DataRow)
        ' A field whose conversion fails, such as a null column, is skipped and keeps its default,
        ' and the rest of the fields are still filled.
        On Error Resume Next
        With pyDRow
            ayQry.ClassID = CByte(.Item("MsgClsId"))
            ayQry.SubClassID = CByte(.Item("MsgSubClsId"))
            ayQry.TypeID = CByte(.Item("MsgTypId"))
            ayQry.SubTypeID = CByte(.Item("MsgSubTypId"))
            ayQry.LeafID = CInt(.Item("QryId"))
            ayQry.IsReply = CBool(.Item("IsReply"))
            ayQry.Subject = CStr(.Item("Subject"))
            ' The stored integers are cast to the clsMsgCommon enums without checking that the
            ' value is defined.
            ayQry.State = (CType(CInt(.Item("State")), clsMsgCommon.MsgState))
            ayQry.Rating = CInt(.Item("Rating"))
            ayQry.MessageMedium = (CType(CInt(.Item("MsgMedium")), clsMsgCommon.Message_Mediums))
            ayQry.Priority = CInt(.Item("MsgPriority"))
            ayQry.CreationDate = CDate(.Item("MsgCreateDt"))
            ayQry.Resolved = CBool(.Item("Resolved"))
            ayQry.OriginatorActive = CByte(.Item("OriginatorActive"))
            ayQry.AlarmSent = CInt(.Item("AlarmSent"))
            ayQry.MsgBody = CStr(.Item("MessageBody"))
            ayQry.CategoryId = CLng(.Item("CategoryId"))
        End With
    End Sub

    Public Function GetInboxMessage(Optional ByVal piMsgTypId As Integer = -1 _
                                      , Optional ByVal piMsgSubTypId As Integer = -1 _
                                      , Optional ByVal piSrcClsId As Integer = -1 _
                                      , Optional ByVal plSrcId As Integer = -1 _
                                      , Optional ByVal piSrcPostId As Integer = -1 _
                                      , Optional ByVal pdtMsgCreateDtFrom As Date = #1/1/1900# _
                                      , Optional ByVal pdtMsgCreateDtTo As Date = #1/1/1900#) As DataTable

        Dim lsSql As String

        ' The left join to Message_Flow_Attachments yields one row per attachment, so a message
        ' with two attachments appears twice. No Mqy columns are selected, so the join to
        ' Message$Query does not filter.
        lsSql = "SELECT Msg.MsgId,Msg.ThreadId, Msg.Subject, Msg.State, Msg.AlarmSent " & vbCrLf & _
                ",Msg.Rating , Msg.CategoryId, Msg.MsgMedium, Msg.MsgPriority " & vbCrLf & _
                ", Msg.MsgCreateDt, Msg.Resolved " & _
                ", MF.AttachedFileName, MF.Attachment " & vbCrLf & _
                "FROM Message Msg " & vbCrLf & _
                "LEFT OUTER JOIN Message$Query Mqy ON Msg.MsgID = Mqy.QryId " & vbCrLf & _
                "LEFT OUTER JOIN Message_Flow_Attachments MF ON Msg.MsgID = MF.MsgID " & vbCrLf & _
                "WHERE MsgClsId = 6 AND MsgSubClsId = 1 " & vbCrLf

        If piMsgTypId <> -1 Then
            lsSql = lsSql & " AND Msg.MsgTypId = " & piMsgTypId
        End If
        If piMsgSubTypId <> -1 Then
            lsSql = lsSql & " AND Msg.MsgSubTypId = " & piMsgSubTypId
        End If
        If piSrcClsId <> -1 Then
            lsSql = lsSql & " AND Msg.MsgSrcClsId = " & piSrcClsId
        End If
        If plSrcId <> -1 Then
            lsSql = lsSql & " AND Msg.MsgSrcId = " & plSrcId
        End If
        If piSrcPostId <> -1 Then
            lsSql = lsSql & " AND Msg.MsgSrcPostId = " & piSrcPostId
        End If

        ' Adds nothing when both dates are left at #1/1/1900#.
        lsSql = lsSql & GetDateRangeFilteration(pdtMsgCreateDtFrom, pdtMsgCreateDtTo, "MsgCreateDt", " AND ", " BETWEEN ")

        ' Rows come back with the highest MsgID first.
        lsSql = lsSql & " Order By Msg.MsgID Desc"

        Return clsDataAccessFunctions.GetData(lsSql, "", Nothing, "DataSource").Tables(0)

    End Function

    Public Function GetInboxMessageByID(ByVal piMsgId As Integer) As DataTable
        Dim lsSql As String

        lsSql = "SELECT Msg.MsgId,Msg.ThreadId, Msg.Subject, Msg.State, Msg.AlarmSent " & vbCrLf & _
                ",Msg.Rating , Msg.CategoryId, Msg.MsgMedium, Msg.MsgPriority " & vbCrLf & _
                ", Msg.MsgCreateDt, Msg.Resolved " & _
                ", MF.AttachedFileName, MF.Attachment " & vbCrLf & _
                "FROM Message Msg " & vbCrLf & _
                "LEFT OUTER JOIN Message$Query Mqy ON Msg.MsgID = Mqy.QryId " & vbCrLf & _
                "LEFT OUTER JOIN Message_Flow_Attachments MF ON Msg.MsgID = MF.MsgID " & vbCrLf & _
                "WHERE MsgClsId = 6 AND MsgSubClsId = 1 " & vbCrLf

        ' Can still return several rows for one message, one per attachment, or an empty table
        ' when the id does not match.
        lsSql = lsSql & " AND Msg.MsgId = " & piMsgId

        Return clsDataAccessFunctions.GetData(lsSql, "", Nothing, "DataSource").Tables(0)

    End Function

    ''' <summary>
    ''' To Return a String represent all Seach Criteria as between two dates.
    ''' </summary>
    Public Shared Function GetDateRangeFilteration(ByVal pdtStartDate As Date, _
                                                   ByVal pdtEndDate As Date, _
                                                   ByVal psDatabaseFieldName As String, _
                                                   Optional ByVal psOperator As String = " AND ", _
                                                   Optional ByVal psRangeOperator As String = " BETWEEN ") As String

        ' Returns an empty string when both bounds are #1/1/1900#, so callers can always append
        ' the result.
        Dim lsSql As String = ""
        ' Upper-casing makes the ORACLE match case-insensitive; every other source type uses the
        ' quoted-literal form.
        Select Case UCase(clsDataAccessFunctions.GetDataSourceType())
            Case "ORACLE"
                ' A bound left at #1/1/1900# leaves that end open: the start stays 1-1-1900 and
                ' the end becomes 12-31-9999.
                If pdtStartDate <> #1/1/1900# Or pdtEndDate <> #1/1/1900# Then
                    ' Where DueDate BETWEEN TO_DATE(' 1-1-1900','mm-dd-yyyy HH24:ss') AND TO_DATE('12-30-2004',' mm-dd-yyyy HH24:ss') 

                    lsSql = lsSql & " " & psOperator & psDatabaseFieldName & " " & psRangeOperator _
                            & " TO_DATE(" & clsFunctions.GetQuote(IIf(pdtStartDate = Nothing, " 1-1-1900", pdtStartDate.ToString("MM-dd-yyyy 00:00:00"))) _
                            & ",'mm-dd-yyyy HH24:MI:SS') AND TO_DATE(" _
                            & IIf(pdtEndDate = Nothing, " Date(GetDate()) ", clsFunctions.GetQuote(CDate(IIf(pdtEndDate = #1/1/1900#, Date.MaxValue, pdtEndDate)).ToString("MM-dd-yyyy 23:59:59"), False)) _
                            & ",'mm-dd-yyyy HH24:MI:SS')" & vbCrLf
                End If
            ' Same bounds as the Oracle branch, but as quoted literals with milliseconds and no
            ' TO_DATE. The time parts are fixed text in the format strings, so the range covers
            ' the whole start day through the end of the end day, whatever time the passed dates
            ' carry.
            Case Else

                ' A Date equal to Nothing is the default date rather than the sentinel. Such a
                ' start becomes the literal " 1-1-1900", and such an end becomes the unquoted text
                ' Date(GetDate()).
                If pdtStartDate <> #1/1/1900# Or pdtEndDate <> #1/1/1900# Then
                    lsSql = lsSql & " " & psOperator & psDatabaseFieldName & " " & psRangeOperator & " " _
                            & clsFunctions.GetQuote(IIf(pdtStartDate = Nothing, " 1-1-1900", pdtStartDate.ToString("MM-dd-yyyy 00:00:00.000"))) _
                            & " AND " _
                            & IIf(pdtEndDate = Nothing, " Date(GetDate()) ", clsFunctions.GetQuote(CDate(IIf(pdtEndDate = #1/1/1900#, Date.MaxValue, pdtEndDate)).ToString("MM-dd-yyyy 23:59:59.000"), False)) _
                            & vbCrLf
                End If

        End Select

        ' The result begins with the operator, for example " AND MsgCreateDt BETWEEN ...", so it
        ' is appended directly after an existing WHERE clause.
        Return lsSql

    End Function

End Class
