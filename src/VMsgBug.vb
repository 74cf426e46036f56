Option Strict Off

Imports System.Text
Imports System.Globalization
Imports RALNETEC.DataAccess.clsFunctions
Imports RALNETEC.DataAccess.clsDataAccessFunctions

''' <summary>
''' Stores bug-type messages in the Message$Bug table and reads them back, alongside the base
''' message row that the inherited Message class handles. Create, Update and Delete each run the
''' base message step first, then the bug-table step, then commit through clsMsgCommon using
''' mbIsTransactionOn; on any exception they log, roll back and put an error in VErr instead of
''' rethrowing. Property setters raise a per-field changed flag once LeafID is nonzero, and the
''' update writes only the flagged columns. Reading goes through GetBugById, which fills a new
''' instance via IniSql and IniBug, or through GetMessageBug, which builds a filtered list query
''' whose comma lists are checked by GetInList.
''' </summary>
Public Class VMsgBug
    Inherits CSMsgFLow.Message
    Implements IDisposable

    Private mbNumberChanged As Boolean
    Private miNumber As Integer

    Private mdtAssignDate As Date
    Private mbAssignDateChanged As Boolean

    Private mlExpectedResolution As Long
    Private mbExpectedResolutionChanged As Boolean

    Private mlActualDuration As Long
    Private mbActualDurationChanged As Boolean

    Private msStatus As String
    Private mbStatusChanged As Boolean

    Private msGoal As String
    Private mbGoalChanged As Boolean

    Public VErr As CoServer.VError
    Private mdsRemarks As DataTable

    Public RemarksChanged As Boolean

    Public Sub New()
        ' Class 6 and subclass 1 match the fixed "MsgClsId = 6 AND MsgSubClsId = 1" filter in
        ' GetMessageBug, so bugs created here are the ones that query returns; type and subtype
        ' stay 0 until CreateBugByType sets them.
        ClassID = 6
        SubClassID = 1
        TypeID = 0
        SubTypeID = 0
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        GC.SuppressFinalize(Me)
    End Sub

#Region " Create Methods "
    ''' <summary>
    ''' Sets the type and subtype before CreateMessage runs, so the base message is created with
    ''' them. Failures are not rethrown, so callers must check VErr, which is assigned only on
    ''' failure and not cleared on success.
    ''' </summary>
    Public Sub CreateBugByType(ByVal pbtType As Byte, ByVal pbtSubType As Byte)
        TypeID = pbtType
        SubTypeID = pbtSubType

        Try
            CreateMessage()
            CreateWithNoTransaction()
            ' Reached only if both inserts succeed; an exception in either skips the commit and
            ' the catch rolls back instead.
            clsMsgCommon.CommitTransaction(mbIsTransactionOn)

        Catch Exc As Exception
            ErrorLog(Today, "Message", "VMsgBug", "Create Bug", Exc.Message)
            clsMsgCommon.RollBackTransaction(mbIsTransactionOn)
            VErr = New CoServer.VError
            VErr.SetErrorMsg(1, GetErrorMessage(1))
        Finally

        End Try

    End Sub

    Protected Sub CreateWithNoTransaction()
        Dim lsSQL As String = ""
        ' The insert takes BugId from LeafID, so whatever sets LeafID must already have run; the
        ' date and the two strings pass through GetQuote, while the numbers are inserted as CStr
        ' text.
        lsSQL += "INSERT INTO Message$Bug(BugId, AssignDate, ExpectedResolution, ActualDuration," _
              + " Status, Goal " _
              + " ) VALUES(" _
              + CStr(LeafID) + ", " _
              + GetQuote(AssignDate, False) + ", " _
              + CStr(ExpectedResolution) + ", " _
              + CStr(ActualDuration) + ", " _
              + GetQuote(Status, False) + ", " _
              + GetQuote(Goal, False) _
              + " )"
        AddData(lsSQL, "Message$Bug", "DataSource")
    End Sub

#End Region

#Region " Update Methods "

    ''' <summary>
    ''' Same order and error handling as creation: base message update, then the bug columns, then
    ''' the commit.
    ''' </summary>
    Public Overrides Sub Update()

        Try
            MyBase.Update()

            UpdateWithNoTransaction()
            clsMsgCommon.CommitTransaction(mbIsTransactionOn)

        Catch Exc As Exception
            ErrorLog(Today, "MsgBug", "VMsgBug", "Update", Exc.Message)
            clsMsgCommon.RollBackTransaction(mbIsTransactionOn)
            VErr = New CoServer.VError
            VErr.SetErrorMsg(1, GetErrorMessage(1))
        Finally
        End Try

    End Sub

    Protected Sub UpdateWithNoTransaction()
        ' Each changed column adds a fragment ending in ", ". For example, with only Status
        ' flagged the text becomes "UPDATE Message$Bug SET Status ='…', ".
        Dim lsSQL As String = "UPDATE Message$Bug SET "

        If mbAssignDateChanged = True Then lsSQL += "AssignDate = " + GetQuote(AssignDate, False) + ", "
        If mbExpectedResolutionChanged = True Then lsSQL += "ExpectedResolution =" + CStr(ExpectedResolution) + ", "
        If mbActualDurationChanged = True Then lsSQL += "ActualDuration=" + CStr(ActualDuration) + ", "
        If mbStatusChanged = True Then lsSQL += "Status =" + GetQuote(Status, False) + ", "
        If mbGoalChanged = True Then lsSQL += "Goal=" + GetQuote(Goal, False) + ", "

        ' Trimming removes the trailing space so the last character checked is the comma. If no
        ' flag is set, the trimmed text ends in "SET", the test fails, and no statement is sent at
        ' all.
        lsSQL = Trim(lsSQL)
        If Right(lsSQL, 1) = "," Then
            lsSQL = Left(lsSQL, Len(lsSQL) - 1)
            lsSQL = lsSQL + " Where BugId=" + CStr(LeafID) + vbNewLine
            UpdateData(lsSQL, "DataSource")
        End If
    End Sub

#End Region

#Region " Delete Methods "

    ''' <summary>
    ''' The base message delete runs before the Message$Bug row is removed; both are committed
    ''' together or rolled back together.
    ''' </summary>
    Public Overrides Sub Delete()

        Try
            MyBase.Delete()

            DeleteWithNoTransaction()
            clsMsgCommon.CommitTransaction(mbIsTransactionOn)

        Catch Exc As Exception
            ErrorLog(Today, "MsgBug", "VMsgBug", "Delete", Exc.Message)
            clsMsgCommon.RollBackTransaction(mbIsTransactionOn)
            VErr = New CoServer.VError
            VErr.SetErrorMsg(1, GetErrorMessage(1))
        Finally

        End Try

    End Sub

    Protected Sub DeleteWithNoTransaction()
        Dim lsSQL As String
        lsSQL = "DELETE FROM Message$Bug " _
              + "WHERE BugId=" + CStr(LeafID) + vbNewLine
        DeleteData(lsSQL, "DataSource")
    End Sub

#End Region

#Region " Get Methods "

    ''' <summary>
    ''' With piIdType 0 the id is matched against BugId, and with any other value against MsgNumber.
    ''' The result is a new VMsgBug, not this instance, and it is Nothing when no row matches. Only
    ''' the first row is used when several match.
    ''' </summary>
    Public Function GetBugById(ByVal piLeafId As Integer, Optional ByVal piIdType As Integer = 0) As VMsgBug
        Dim lsSQL As String
        Dim ldtBug As New DataTable

        lsSQL = IniSql() + " FROM Message$Bug MsgBug " _
              + "INNER JOIN Message Msg ON MsgBug.BugId = Msg.MsgId " _
              & IIf(piIdType = 0, " WHERE BugId=" + CStr(piLeafId) + "", _
                    " WHERE MsgNumber=" + CStr(piLeafId) + "")

        'To Generate the Proper Row
        ldtBug = GetData(lsSQL, "", Nothing, "DataSource").Tables(0)

        With ldtBug
            If .Rows.Count <> 0 Then
                Dim lBug As New VMsgBug
                Call IniBug(lBug, ldtBug.Rows(0))
                Return lBug
            End If
        End With

        Return Nothing
    End Function

    ''' <summary>
    ''' Each optional argument has a sentinel (-1, "" or #1/1/1900#) that leaves its filter out, and
    ''' every filter given is ANDed. For example, psState "1,2" with piRating 3 adds " AND Msg.State
    ''' IN (1,2)  AND Msg.Rating = 3". Because Message_Flow and Message_Flow_Target are
    ''' outer-joined, a message yields one row per flow and target pair. A filter on an MF or MT
    ''' column drops messages that have no matching row there.
    ''' </summary>
    Public Shared Function GetMessageBug(Optional ByVal piMsgTypId As Integer = -1 _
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
                                                        , Optional ByVal psDeptIDs As String = "" _
                                                        , Optional ByVal psOriginatorState As String = "" _
                                                        , Optional ByVal psResponderState As String = "" _
                                                        , Optional ByVal pdtInwardDateFrom As Date = #1/1/1900# _
                                                        , Optional ByVal pdtInwardDateTo As Date = #1/1/1900# _
                                                        , Optional ByVal pdtOutwardDateFrom As Date = #1/1/1900# _
                                                        , Optional ByVal pdtOutwardDateTo As Date = #1/1/1900# _
                                                        ) As DataTable

        ' 300 is only the starting capacity; the builder grows as filters are appended.
        Dim lsbSQL As New Text.StringBuilder(300)
        lsbSQL.Append("SELECT Msg.MsgId,Msg.ThreadId, Msg.Subject, Msg.State, Msg.AlarmSent ") _
                .Append(",Msg.Rating , Msg.CategoryId, Msg.MsgMedium, Msg.MsgPriority ") _
                .Append(", Msg.MsgCreateDt, Msg.Resolved ") _
                .Append(",MsgBug.MsgNumber, MsgBug.AssignDate, MsgBug.ExpectedResolution ") _
                .Append(",MsgBug.ActualDuration, MsgBug.Status,MsgBug.Goal ") _
                .Append(",OC.CategoryID,OC.CategoryName,OC.CategoryShortName,OC.Description ") _
                .Append(",OC.ParentID,OC2.CategoryName AS ParentCategoryName,OC.OrgID ") _
                .Append(",CM.DeptID,CM.Severity,CM.Nature ") _
                .Append(",MT.TargetClsId,MT.TargetSubClsId,MT.TargetId, MT.ResponderActive, MT.TargetType, MT.SentDate ") _
                .Append(",MF.FlowId, MF.InwardNo, MF.OutwardNo,MF.InwardDate,MF.OutwardDate ") _
                .Append(",MF.FlowOrder,MF.OriginatorState,MF.ResponderState,MF.PrevFlowId ") _
                .Append("FROM Message Msg ") _
                .Append("INNER JOIN Message$Bug MsgBug ON Msg.MsgId = MsgBug.BugId ") _
                .Append("LEFT OUTER JOIN CategoryMapping CM ON Msg.CategoryId = CM.CategoryID ") _
                .Append("LEFT OUTER JOIN ObjectCategory OC ON CM.CategoryID = OC.CategoryID ") _
                .Append("LEFT OUTER JOIN ObjectCategory OC2 ON OC.ParentID = OC2.CategoryID ") _
                .Append("LEFT OUTER JOIN Message_Flow MF ON Msg.MsgID = MF.MsgID ") _
                .Append("LEFT OUTER JOIN Message_Flow_Target MT ON Msg.MsgID = MT.MsgID AND MF.FlowId = MT.FlowId ") _
                .Append("WHERE MsgClsId = 6 AND MsgSubClsId = 1 ")

        ' Integers are appended through StringBuilder.Append, so they go into the SQL as plain
        ' numeric text.
        If piMsgTypId <> -1 Then lsbSQL.Append(" AND Msg.MsgTypId = ").Append(piMsgTypId)
        If piMsgSubTypId <> -1 Then lsbSQL.Append(" AND Msg.MsgSubTypId = ").Append(piMsgSubTypId)

        If piSrcClsId <> -1 Then lsbSQL.Append(" AND Msg.MsgSrcClsId = ").Append(piSrcClsId)
        If plSrcId <> -1 Then lsbSQL.Append(" AND Msg.MsgSrcId = ").Append(plSrcId)

        If piTargetClsId <> -1 Then lsbSQL.Append(" AND MT.TargetClsId = ").Append(piTargetClsId)
        If piTargetSubClsId <> -1 Then lsbSQL.Append(" AND MT.TargetSubClsId = ").Append(piTargetSubClsId)
        If plTargetId <> -1 Then lsbSQL.Append(" AND MT.TargetId = ").Append(plTargetId)

        'State
        If psState <> "" Then lsbSQL.Append(" AND Msg.State IN (").Append(GetInList(psState)).Append(") ")

        'Originator Active
        If psOriginatorActive <> "" Then lsbSQL.Append(" AND Msg.OriginatorActive IN (").Append(GetInList(psOriginatorActive)).Append(") ")

        'Responder Active
        If psResponderActive <> "" Then lsbSQL.Append(" AND MT.ResponderActive IN (").Append(GetQuoteForIn(psResponderActive)).Append(") ")

        ' Rating and priority are exact matches, unlike the comma-list filters above, which go
        ' through IN.
        If piRating <> -1 Then lsbSQL.Append(" AND Msg.Rating = ").Append(piRating)
        If piPriority <> -1 Then lsbSQL.Append(" AND Msg.MsgPriority = ").Append(piPriority)
        If psCategoryID <> "" Then lsbSQL.Append(" AND Msg.CategoryId IN (").Append(GetInList(psCategoryID)).Append(") ")

        ' Both date bounds are inclusive, and either can be given alone for an open-ended range.
        If pdtFromDate <> #1/1/1900# Then lsbSQL.Append(" AND Msg.MsgCreateDt >= ").Append(GetQuote(pdtFromDate, False))
        If pdtToDate <> #1/1/1900# Then lsbSQL.Append(" AND Msg.MsgCreateDt <= ").Append(GetQuote(pdtToDate, False))

        ' Department, originator state and responder state lists are validated by GetInList, so a
        ' bad item raises ArgumentException out of this method, which has no handler.
        If psDeptIDs <> "" Then lsbSQL.Append(" AND CM.DeptID IN (").Append(GetInList(psDeptIDs)).Append(") ")
        If psOriginatorState <> "" Then lsbSQL.Append(" AND MF.OriginatorState IN (").Append(GetInList(psOriginatorState)).Append(") ")
        If psResponderState <> "" Then lsbSQL.Append(" AND MF.ResponderState IN (").Append(GetInList(psResponderState)).Append(") ")


        If pdtInwardDateFrom <> #1/1/1900# Then lsbSQL.Append(" AND MF.InwardDate >= ").Append(GetQuote(pdtInwardDateFrom, False))
        If pdtInwardDateTo <> #1/1/1900# Then lsbSQL.Append(" AND MF.InwardDate <= ").Append(GetQuote(pdtInwardDateTo, False))

        If pdtOutwardDateFrom <> #1/1/1900# Then lsbSQL.Append(" AND MF.OutwardDate >= ").Append(GetQuote(pdtOutwardDateFrom, False))
        If pdtOutwardDateTo <> #1/1/1900# Then lsbSQL.Append(" AND MF.OutwardDate <= ").Append(GetQuote(pdtOutwardDateTo, False))

        ' psSortBy is appended as given, so it must be an ORDER BY expression valid against the
        ' selected columns. DESC is added only when a sort column is supplied.
        If psSortBy <> "" Then
            lsbSQL.Append(" Order By ").Append(psSortBy)
            If pbSortAscending = False Then lsbSQL.Append(" DESC ")
        End If
        ' Only the first table of the returned set is used.
        Return GetData(lsbSQL.ToString(), "", Nothing, "DataSource").Tables(0)

    End Function

    ''' <summary>
    ''' Splits on commas and trims each item. A number is re-emitted in invariant form, so " 5,
    ''' -2.50" becomes "5,-2.50". A single-quoted item is kept only if its inner quotes come in
    ''' doubled pairs, so "'a''b'" passes and "'a'b'" throws. An empty item, as in "1,,2" or a
    ''' trailing comma, fails both tests and throws.
    ''' </summary>
    Private Shared Function GetInList(ByVal psList As String) As String
        Dim lsbList As New StringBuilder(psList.Length)
        Dim ldValue As Decimal
        Dim lsValue As String
        For Each lsItem As String In psList.Split(","c)
            lsValue = lsItem.Trim()
            ' The separator goes before every item except the first, so the result never starts or
            ' ends with a comma.
            If lsbList.Length > 0 Then lsbList.Append(",")
            ' Only a leading sign and a decimal point are allowed, so exponents, currency symbols
            ' and thousands separators make the item fall through to the quote check.
            If Decimal.TryParse(lsValue, NumberStyles.AllowLeadingSign Or NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, ldValue) Then
                lsbList.Append(ldValue.ToString(CultureInfo.InvariantCulture))
            ElseIf lsValue.Length >= 2 AndAlso lsValue.StartsWith("'") AndAlso lsValue.EndsWith("'") _
                    AndAlso lsValue.Substring(1, lsValue.Length - 2).Replace("''", "").IndexOf("'"c) < 0 Then
                lsbList.Append(lsValue)
            Else
                Throw New ArgumentException("Invalid list value: " + lsValue)
            End If
        Next
        Return lsbList.ToString()
    End Function

    ''' <summary>
    ''' Supplies the column list only; GetBugById appends FROM, the join and WHERE. Every column
    ''' that IniBug reads by name must appear here.
    ''' </summary>
    Private ReadOnly Property IniSql() As String
        Get
            Return "SELECT Msg.MsgClsId, Msg.MsgSubClsId, Msg.MsgTypId, Msg.MsgSubTypId " _
                  + ",MsgBug.BugId, MsgBug.MsgNumber, MsgBug.AssignDate, MsgBug.ExpectedResolution" _
                  + ", MsgBug.ActualDuration, MsgBug.Status, MsgBug.Goal, " _
                  + " Msg.ThreadId, Msg.Subject, Msg.State, Msg.AlarmSent, Msg.Rating, " _
                  + " Msg.CategoryId, Msg.MsgSrcClsId, Msg.MsgSrcId, " _
                  + " Msg.PrevMsgId, Msg.MsgMedium, " _
                  + " Msg.MsgPriority, Msg.MsgCreateDt, " _
                  + " Msg.Resolved, Msg.OriginatorActive, " _
                  + " Msg.MessageBody "
        End Get
    End Property

#End Region

#Region " Public Properties "

    ''' <summary>
    ''' Like the other bug setters, this raises its changed flag only when LeafID is nonzero, so
    ''' values set before the object has an id are not treated as changes.
    ''' </summary>
    Public Property Number() As Integer
        Get
            Number = miNumber
        End Get
        Set(ByVal Value As Integer)
            miNumber = Value
            If LeafID <> 0 Then mbNumberChanged = True
        End Set
    End Property
    ' for bug
    Public Property AssignDate() As Date
        Get
            AssignDate = mdtAssignDate
        End Get
        Set(ByVal Value As Date)
            mdtAssignDate = Value
            If LeafID <> 0 Then mbAssignDateChanged = True
        End Set
    End Property

    ' for bug
    Public Property ExpectedResolution() As Long
        Get
            ExpectedResolution = mlExpectedResolution
        End Get
        Set(ByVal Value As Long)
            mlExpectedResolution = Value
            If LeafID <> 0 Then mbExpectedResolutionChanged = True
        End Set
    End Property

    ' for bug
    Public Property ActualDuration() As Long
        Get
            ActualDuration = mlActualDuration
        End Get
        Set(ByVal Value As Long)
            mlActualDuration = Value
            If LeafID <> 0 Then mbActualDurationChanged = True
        End Set
    End Property
    ' for bug
    Public Property Status() As String
        Get
            Status = msStatus
        End Get
        Set(ByVal Value As String)
            msStatus = Value
            If LeafID <> 0 Then mbStatusChanged = True
        End Set
    End Property

    ''' <summary>
    ''' Goal is written by both the insert and the flagged update.
    ''' </summary>
    Public Property Goal() As String
        Get
            Goal = msGoal
        End Get
        Set(ByVal Value As String)
            msGoal = Value
            If LeafID <> 0 Then mbGoalChanged = True
        End Set
    End Property

    ''' <summary>
    ''' Remarks has no changed flag of its own. The public RemarksChanged field is separate and is
    ''' not set by this property.
    ''' </summary>
    Public Property Remarks() As DataTable
        Get
            Remarks = mdsRemarks
        End Get
        Set(ByVal Value As DataTable)
            mdsRemarks = Value
        End Set
    End Property

#End Region

#Region " Iniatalisation Methods "
    ''' <summary>
    ''' Fills the instance passed in rather than Me. With Option Strict Off each DataRow value is
    ''' converted implicitly, and no column is checked for DBNull first.
    ''' </summary>
    Private Sub IniBug(ByVal bug As VMsgBug, ByVal pyDRow As DataRow)

        With bug
            .ClassID = pyDRow("MsgClsId")
            .SubClassID = pyDRow("MsgSubClsId")
            .TypeID = pyDRow("MsgTypId")
            .SubTypeID = pyDRow("MsgSubTypId")

            ' These setters run while the target's LeafID has not yet been assigned below. Whether
            ' the loaded values raise changed flags therefore depends on the id the object held
            ' before this call.
            .Number = pyDRow("MsgNumber")
            .AssignDate = pyDRow("AssignDate")
            .ExpectedResolution = pyDRow("ExpectedResolution")
            .ActualDuration = pyDRow("ActualDuration")
            .Status = pyDRow("Status")
            .Goal = pyDRow("Goal")
            ' Assigned after the bug fields and before the base message fields, so the id is in
            ' place before those base setters run.
            .LeafID = pyDRow("BugId")

            .Subject = pyDRow("Subject")
            .State = pyDRow("State")
            .Rating = pyDRow("Rating")
            .MessageMedium = pyDRow("MsgMedium")
            .Priority = pyDRow("MsgPriority")

            .CreationDate = pyDRow("MsgCreateDt")
            .Resolved = pyDRow("Resolved")
            .OriginatorActive = pyDRow("OriginatorActive")
            .AlarmSent = pyDRow("AlarmSent")
            .MsgBody = pyDRow("MessageBody")

            .CategoryId = pyDRow("CategoryId")

            ' Called last so that it sees every field already loaded from the row.
            Call GetRowForHistory(bug)
        End With

    End Sub
#End Region

End Class
