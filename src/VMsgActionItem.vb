Imports RALNETEC.DataAccess
Imports RALNETEC.DataAccess.clsDataAccessFunctions
Imports RALNETEC.DataAccess.clsFunctions
Imports CoServer

''' <summary>
''' Extends Message with an action-item record kept in the Message$ActionItem table, whose ActionId
''' column joins to the base message's MsgId. The instance methods write that row next to the base
''' message row. The shared methods return filtered DataTables, not objects. Create, update and
''' delete catch their errors and report them through VErr instead of throwing.
''' </summary>
Public Class VMsgActionItem
    Inherits Message
    Implements IDisposable
#Region " Variable Declaration "
    ''' <summary>
    ''' Filled from the ActionID column. The INSERT, UPDATE and DELETE statements key on LeafID
    ''' instead, and IniActionItem copies this value into LeafID so both agree for a loaded item.
    ''' </summary>
    Private mlActionID As Long
    ''' <summary>
    ''' The enum-typed properties are stored as Integer and the getters cast back. A database value
    ''' that matches no enum member still round-trips as its raw number.
    ''' </summary>
    Private miActionGrade As Integer
    Private miActionMode As Integer
    Private miActionStage As Integer
    ''' <summary>
    ''' No Action_Status member is zero, so a fresh object reports ActionStatus as 0, outside the
    ''' enum, until it is assigned or loaded.
    ''' </summary>
    Private miActionStatus As Integer
    Private mlAssignTo As Long
    ''' <summary>
    ''' Holds DateTime's default value until set. Both the insert and the update write it on every
    ''' call.
    ''' </summary>
    Private mdtEndDate As DateTime
    Private mdtStartDate As DateTime
    Private mlActionByID As Long
    ''' <summary>
    ''' Holds Nothing until set. It is handed to GetQuote as is by the insert and the update.
    ''' </summary>
    Private msDetails As String
    Private mdtVisitedOn As DateTime
    ''' <summary>
    ''' Gets a new VError with code 1 only when CreateActionByType, Update or Delete catches an
    ''' exception. A successful call leaves it untouched, so a value from an earlier failure stays
    ''' visible.
    ''' </summary>
    Public VErr As VError
#End Region

    ''' <summary>
    ''' Select list only, with no FROM clause. GetActionItemById appends the FROM and join that
    ''' define the Msg and MsgActionItem aliases these columns depend on. The list includes every
    ''' action-item column that IniActionItem reads by name.
    ''' </summary>
    Private ReadOnly Property IniSql() As String
        Get
            Return "SELECT  Msg.MsgClsId, Msg.MsgSubClsId, Msg.MsgTypId, Msg.MsgSubTypId " & _
            ",MsgActionItem.ActionId,  MsgActionItem.ActionGrade, MsgActionItem.ActionMode, MsgActionItem.ActionStage, " & _
            " MsgActionItem.ActionStatus, MsgActionItem.AssignTo, MsgActionItem.EndDate, " & _
            " MsgActionItem.StartDate , MsgActionItem.ActionByID, MsgActionItem.Details, MsgActionItem.VisitedOn, " & _
            " Msg.ThreadId, Msg.Subject, Msg.State, Msg.AlarmSent, Msg.Rating, " & _
            " Msg.CategoryId, Msg.MsgSrcClsId, Msg.MsgSrcId, " & _
            " Msg.PrevMsgId, Msg.MsgMedium, " & _
            " Msg.MsgPriority, Msg.MsgCreateDt, " & _
            " Msg.Resolved, Msg.OriginatorActive, " & _
            " Msg.MessageBody "
        End Get
    End Property

#Region " Public Properties "
    ''' <summary>
    ''' The grades are distinct powers of two (1, 2, 4), so they can be combined bitwise. For
    ''' example, HOT Or COLD gives 5, and each grade can still be tested with And; NONE (0) has no
    ''' bit set.
    ''' </summary>
    Enum Call_Grades
        NONE = 0
        HOT = 1
        WARM = 2
        COLD = 4
    End Enum

    ''' <summary>
    ''' Stage values double from 1 to 32, giving six separate bits; for example, BOOKING Or OTHER is
    ''' 48.
    ''' </summary>
    Enum Call_Stages
        NONE = 0
        TELEENQUIRY = 1
        RECALL = 2
        WALK_IN = 4
        REVISIT = 8
        BOOKING = 16
        OTHER = 32
    End Enum

    ''' <summary>
    ''' Uses the same bit layout, 1, 2, 4, 8, with NONE as 0. GetSiteActionData compares ActionMode
    ''' by equality, so a combined value only matches rows stored with the same combination.
    ''' </summary>
    Enum Action_Mode
        NONE = 0
        TELEENQUIRY = 1
        INVITATION = 2
        WALK_IN = 4
        OTHER = 8
    End Enum

    ''' <summary>
    ''' Sequential values 1 to 4, not bits, so a status is a single choice. There is no zero member.
    ''' </summary>
    Enum Action_Status
        Pending = 1
        Prospond = 2
        SitevisitDone = 3
        SiteVisitCancel = 4
    End Enum

    Public Property ActionID() As Long
        Get
            Return mlActionID
        End Get
        Set(ByVal Value As Long)
            mlActionID = Value
        End Set
    End Property

    ''' <summary>
    ''' Widened to Integer on set and cast back to the enum on get. IniActionItem assigns Integer
    ''' column values here through implicit conversion.
    ''' </summary>
    Public Property ActionGrade() As Call_Grades
        Get
            Return CType(miActionGrade, Call_Grades)
        End Get
        Set(ByVal Value As Call_Grades)
            miActionGrade = Value
        End Set
    End Property

    Public Property ActionMode() As Action_Mode
        Get
            Return CType(miActionMode, Action_Mode)
        End Get
        Set(ByVal Value As Action_Mode)
            miActionMode = Value
        End Set
    End Property

    Public Property ActionStage() As Call_Stages
        Get
            Return CType(miActionStage, Call_Stages)
        End Get
        Set(ByVal Value As Call_Stages)
            miActionStage = Value
        End Set
    End Property

    Public Property ActionStatus() As Action_Status
        Get
            Return CType(miActionStatus, Action_Status)
        End Get
        Set(ByVal Value As Action_Status)
            miActionStatus = Value
        End Set
    End Property

    ''' <summary>
    ''' GetActionItemById can also filter on this column through its piAssignTo argument.
    ''' </summary>
    Public Property AssignTo() As Long
        Get
            Return mlAssignTo
        End Get
        Set(ByVal Value As Long)
            mlAssignTo = Value
        End Set
    End Property

    Public Property EndDate() As Date
        Get
            Return mdtEndDate
        End Get
        Set(ByVal Value As Date)
            mdtEndDate = Value
        End Set
    End Property

    Public Property StartDate() As Date
        Get
            Return mdtStartDate
        End Get
        Set(ByVal Value As Date)
            mdtStartDate = Value
        End Set
    End Property

    Public Property ActionByID() As Long
        Get
            Return mlActionByID
        End Get
        Set(ByVal Value As Long)
            mlActionByID = Value
        End Set
    End Property

    Public Property Details() As String
        Get
            Return msDetails
        End Get
        Set(ByVal Value As String)
            msDetails = Value
        End Set
    End Property

    ''' <summary>
    ''' Written by the insert and update like the other dates.
    ''' </summary>
    Public Property VisitedOn() As Date
        Get
            Return mdtVisitedOn
        End Get
        Set(ByVal value As Date)
            mdtVisitedOn = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Sets the inherited class, subclass and type fields. The shared queries filter on MsgClsId =
    ''' 6 AND MsgSubClsId = 1, the same numbers assigned to ClassID and SubClassID here.
    ''' </summary>
    Public Sub New()
        ClassID = 6
        SubClassID = 1
        ' CreateActionByType replaces both TypeID and SubTypeID with its own arguments before
        ' creating.
        TypeID = clsMsgCommon.MsgType.Action
        SubTypeID = 0   ' All Message_ActionItem should have SubTypeID zero
    End Sub

    ''' <summary>
    ''' Only suppresses finalization; nothing is released here, so repeated calls have no further
    ''' effect.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Creates the base message and the action-item row, then commits. The INSERT reads the action
    ''' fields from the properties at this point, so they must already be set.
    ''' </summary>
    Public Sub CreateActionByType( _
        ByVal pbtType As Byte, _
        ByVal pbtSubType As Byte)

        ' The Byte arguments widen into the inherited type fields and override the constructor's
        ' values.
        TypeID = pbtType
        SubTypeID = pbtSubType

        Try

            ' The base message is created before the detail row, whose ActionId is taken from
            ' LeafID when the INSERT is built.
            CreateMessage()
            CreateWithNoTransaction()
            ' Commit is delegated with the shared mbIsTransactionOn flag; neither step above
            ' commits or rolls back by itself.
            clsMsgCommon.CommitTransaction(ModVariables.mbIsTransactionOn)
        Catch ex As Exception
            ErrorLog(Today, "Message", "VMsgActionItem", "Create ActionItem", ex.Message)
            clsMsgCommon.RollBackTransaction(ModVariables.mbIsTransactionOn)
            VErr = New VError
            VErr.SetErrorMsg(1, GetErrorMessage(1))
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Builds the INSERT by concatenation: the numeric and enum fields go in bare, while the dates
    ''' and Details pass through GetQuote. Commit and rollback are left to the caller.
    ''' </summary>
    Protected Sub CreateWithNoTransaction()
        Dim sSql As String = ""
        sSql = sSql & "INSERT INTO Message$ActionItem" & _
        "(ActionId, ActionGrade, ActionMode, ActionStage, ActionStatus, AssignTo, EndDate, StartDate, " & _
        "ActionByID, Details, VisitedOn  ) " & _
        "VALUES(" & LeafID & ", " & ActionGrade & ", " & ActionMode & ", " & _
        ActionStage & ", " & ActionStatus & ", " & _
        AssignTo & ", " & GetQuote(EndDate, False) & ", " & GetQuote(StartDate, False) & ", " & _
        ActionByID & ", " & GetQuote(Details, False) & "," & GetQuote(VisitedOn, False) & " )"
        ' The last argument is the data source key "DataSource", the same one every query in this
        ' class uses.
        AddData(sSql, "Message$ActionItem", "DataSource")
    End Sub

    ''' <summary>
    ''' Rewrites every action column from the current properties and selects the row by LeafID;
    ''' ActionId itself is never changed. A field that was never loaded or set overwrites the stored
    ''' value with its default.
    ''' </summary>
    Protected Sub UpdateWithNoTransaction()
        Dim sSql As String = "UPDATE Message$ActionItem SET "
        sSql = sSql & " ActionGrade = " & ActionGrade & ", "
        sSql = sSql & " ActionMode = " & ActionMode & ", "
        sSql = sSql & " ActionStage = " & ActionStage & ", "
        sSql = sSql & " ActionStatus = " & ActionStatus & ", "
        sSql = sSql & " AssignTo = " & AssignTo & ", "
        sSql = sSql & " EndDate = " & GetQuote(EndDate, False) & ", "
        sSql = sSql & " StartDate = " & GetQuote(StartDate, False) & ", "
        sSql = sSql & " ActionByID = " & ActionByID & ", "
        sSql = sSql & " Details = " & GetQuote(Details, False) & ", "
        ' Every SET part, including this last one, ends with ", ".
        sSql = sSql & " VisitedOn = " & "" & GetQuote(VisitedOn, False) & ", "
        ' Trimming drops the final space, so the comma becomes the last character (e.g. "...
        ' VisitedOn = x,"). The next step strips it before the WHERE clause is added.
        sSql = Trim(sSql)
        If Right(sSql, 1) = "," Then
            sSql = Left(sSql, Len(sSql) - 1)
            ' The vbNewLine after the key keeps any text appended later on its own line.
            sSql = sSql & " Where ActionID = " & LeafID & vbNewLine
            UpdateData(sSql, "DataSource")
        End If
    End Sub

    ''' <summary>
    ''' Updates the base message first, then the detail row, and commits both under the shared flag.
    ''' A failure in either is logged, rolled back and reported as VErr code 1 without rethrowing.
    ''' </summary>
    Public Overrides Sub Update()
        Try
            MyBase.Update()
            UpdateWithNoTransaction()
            clsMsgCommon.CommitTransaction(ModVariables.mbIsTransactionOn)
        Catch ex As Exception
            ErrorLog(Today, "CsMsgFlow", "VMsgActionItem", "Update", ex.Message)
            clsMsgCommon.RollBackTransaction(ModVariables.mbIsTransactionOn)
            VErr = New VError
            VErr.SetErrorMsg(1, GetErrorMessage(1))
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Removes only the detail row whose ActionId equals LeafID; there is no commit here.
    ''' </summary>
    Protected Sub DeleteWithNoTransaction()
        Dim ssql As String = "DELETE FROM Message$ActionItem " & _
        " WHERE ActionId=" & LeafID & vbNewLine
        DeleteData(ssql, "DataSource")
    End Sub

    ''' <summary>
    ''' The base delete runs before the detail delete, and both share one commit or rollback. On
    ''' failure VErr holds code 1 and nothing is thrown.
    ''' </summary>
    Public Overrides Sub Delete()
        Try
            MyBase.Delete()
            DeleteWithNoTransaction()
            clsMsgCommon.CommitTransaction(ModVariables.mbIsTransactionOn)
        Catch ex As Exception
            ErrorLog(Today, "CsMsgFlow", "VMsgActionItem", "Delete", ex.Message)
            clsMsgCommon.RollBackTransaction(ModVariables.mbIsTransactionOn)
            VErr = New VError
            VErr.SetErrorMsg(1, GetErrorMessage(1))
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Returns a new, filled VMsgActionItem instead of loading Me, so it can be called on any
    ''' instance. Nothing means no row matched.
    ''' </summary>
    Public Function GetActionItemById(ByVal piLeafId As Integer, Optional ByVal piIdType As Integer = 0, Optional ByVal piAssignTo As Integer = 0) As VMsgActionItem
        Dim oMsgActInfoDt As DataTable = New DataTable
        Dim mesgActionItemSql As String

        ' The inner join means only messages that have an action-item row can be found.
        mesgActionItemSql = IniSql + " FROM Message$ActionItem MsgActionItem " + _
                            "INNER JOIN Message Msg ON MsgActionItem.ActionId = Msg.MsgId "

        ' piIdType selects the key column: 0 matches ActionId, any other value matches MsgNumber.
        ' For example, piLeafId 42 with piIdType 1 gives " WHERE MsgNumber=42".
        mesgActionItemSql = mesgActionItemSql & IIf(piIdType = 0, " WHERE ActionId = " & piLeafId, " WHERE MsgNumber=" & piLeafId)
        ' 0 means no assignee filter. piAssignTo 7 adds " And AssignTo = 7", so an item assigned
        ' to anyone else returns Nothing.
        If piAssignTo <> 0 Then
            mesgActionItemSql = mesgActionItemSql + " And AssignTo = " & piAssignTo
        End If
        ' Only the first table of the returned set is read.
        oMsgActInfoDt = GetData(mesgActionItemSql, "", Nothing, "DataSource").Tables(0)
        ' Rows.Count is used as a Boolean: zero is False and any positive count is True. When
        ' several rows match, only the first is loaded.
        If oMsgActInfoDt.Rows.Count Then
            Dim oMsgActionItem As VMsgActionItem
            oMsgActionItem = New VMsgActionItem
            IniActionItem(oMsgActionItem, oMsgActInfoDt.Rows(0))
            GetActionItemById = oMsgActionItem
        Else
            GetActionItemById = Nothing
        End If

        oMsgActInfoDt = Nothing
    End Function

    ''' <summary>
    ''' Fills the base part through Init_Msg, then each action field by column name. A NULL in any
    ''' of these columns arrives as DBNull, and its CType throws; nothing here catches it.
    ''' </summary>
    Private Sub IniActionItem(ByVal ActionItem As VMsgActionItem, ByVal pyDRow As DataRow)
        With ActionItem
            .Init_Msg(pyDRow)
            .ActionID = CType(pyDRow("ActionID"), Long)
            .ActionGrade = CType(pyDRow("ActionGrade"), Integer)
            .ActionMode = CType(pyDRow("ActionMode"), Integer)
            .ActionStage = CType(pyDRow("ActionStage"), Integer)
            .ActionStatus = CType(pyDRow("ActionStatus"), Integer)
            .AssignTo = CType(pyDRow("AssignTo"), Long)
            .EndDate = CType(pyDRow("EndDate"), Date)
            .StartDate = CType(pyDRow("StartDate"), Date)
            .ActionByID = CType(pyDRow("ActionByID"), Long)
            .Details = CType(pyDRow("Details"), String)
            ' LeafID is narrowed from the Long ActionID, so an id above Integer.MaxValue raises an
            ' OverflowException. This assignment is what makes later Update and Delete calls
            ' target the loaded row.
            .LeafID = CType(.ActionID, Integer)
            .VisitedOn = CType(pyDRow("VisitedOn"), Date)
        End With
        ' Runs after every field is assigned, so it receives the fully loaded item.
        Call GetRowForHistory(ActionItem)
    End Sub

    ''' <summary>
    ''' Every filter is optional: -1 for numbers, an empty string for lists and the sentinel default
    ''' date for dates mean "not filtered". Each filter that is supplied adds one AND clause to a
    ''' fixed joined query, and the first table of the result is returned.
    ''' </summary>
    Public Shared Function GetMessageActionItem(Optional ByVal piMsgTypId As Integer = -1, _
      Optional ByVal piMsgSubTypId As Integer = -1, _
      Optional ByVal piSrcClsId As Integer = -1, _
      Optional ByVal plSrcId As Integer = -1, _
      Optional ByVal piTargetClsId As Integer = -1, _
      Optional ByVal piTargetSubClsId As Integer = -1, _
      Optional ByVal plTargetId As Integer = -1, _
      Optional ByVal psState As String = "", _
      Optional ByVal psOriginatorActive As String = "", _
      Optional ByVal psResponderActive As String = "", _
      Optional ByVal piRating As Integer = -1, _
      Optional ByVal piPriority As Integer = -1, _
      Optional ByVal psSortBy As String = "", _
      Optional ByVal pbSortAscending As Boolean = True, _
      Optional ByVal psCategoryID As String = "", _
      Optional ByVal pdtFromDate As Date = #1/1/1900#, _
      Optional ByVal pdtToDate As Date = #1/1/1900#, _
      Optional ByVal psDeptIDs As String = "", _
      Optional ByVal psOriginatorState As String = "", _
      Optional ByVal psResponderState As String = "", _
      Optional ByVal pdtInwardDateFrom As Date = #1/1/1900#, _
      Optional ByVal pdtInwardDateTo As Date = #1/1/1900#, _
      Optional ByVal pdtOutwardDateFrom As Date = #1/1/1900#, _
      Optional ByVal pdtOutwardDateTo As Date = #1/1/1900#, _
      Optional ByVal pdtStartDateFrom As Date = #1/1/1900#, _
      Optional ByVal pdtStartDateTo As Date = #1/1/1900#) As DataTable

        ' The capacity is only a starting size; the builder grows as clauses are appended.
        Dim strSql As New System.Text.StringBuilder(300%)                  ' String Size 300 Initial capacity
        ' Message_Flow, Message_Flow_Target, category and person tables are outer-joined, so their
        ' columns come back null when missing. A message with several flows or targets yields one
        ' row per combination, because DISTINCT only collapses identical rows.
        strSql.Append("SELECT distinct Msg.MsgId,Msg.ThreadId, Msg.Subject, Msg.State, Msg.AlarmSent ") _
            .Append(",Msg.Rating , Msg.CategoryId, Msg.MsgMedium, Msg.MsgPriority ") _
            .Append(", Msg.MsgCreateDt, Msg.Resolved ") _
            .Append(", MsgActionItem.ActionID, MsgActionItem.ActionGrade, MsgActionItem.ActionMode, MsgActionItem.ActionStage ") _
            .Append(", MsgActionItem.ActionStatus, MsgActionItem.AssignTo, MsgActionItem.EndDate ") _
            .Append(", MsgActionItem.StartDate , MsgActionItem.ActionByID, MsgActionItem.Details, MsgActionItem.VisitedOn ") _
            .Append(",OC.CategoryID,OC.CategoryName,OC.CategoryShortName,OC.Description ") _
            .Append(",OC.ParentID,OC2.CategoryName AS ParentCategoryName,OC.OrgID ") _
            .Append(",CM.DeptID,CM.Severity,CM.Nature ") _
            .Append(",MT.TargetClsId,MT.TargetSubClsId,MT.TargetId, MT.ResponderActive, MT.TargetType, MT.SentDate ") _
            .Append(",MF.FlowId, MF.InwardNo, MF.OutwardNo,MF.InwardDate,MF.OutwardDate ") _
            .Append(",MF.FlowOrder,MF.OriginatorState,MF.ResponderState,MF.PrevFlowId ") _
            .Append(",OrgP.Phone, OrgP.Mobile ") _
            .Append("FROM Message Msg ") _
            .Append("INNER JOIN Message$ActionItem MsgActionItem ON Msg.MsgId = MsgActionItem.ActionId ") _
            .Append("LEFT OUTER JOIN CategoryMapping CM ON Msg.CategoryId = CM.CategoryID ") _
            .Append("LEFT OUTER JOIN ObjectCategory OC ON CM.CategoryID = OC.CategoryID ") _
            .Append("LEFT OUTER JOIN ObjectCategory OC2 ON OC.ParentID = OC2.CategoryID ") _
            .Append("LEFT OUTER JOIN Message_Flow MF ON Msg.MsgID = MF.MsgID ") _
            .Append("LEFT OUTER JOIN Person OrgP ON Msg.MsgSrcId = OrgP.PersonId ") _
            .Append("LEFT OUTER JOIN Message_Flow_Target MT ON Msg.MsgID = MT.MsgID AND MF.FlowId = MT.FlowId ") _
            .Append("WHERE MsgClsId = 6 AND MsgSubClsId = 1 ")

        ' Numeric filters test equality. Since -1 means "skip", a stored value of -1 cannot be
        ' searched for.
        If piMsgTypId <> -1 Then
            strSql.Append(" AND Msg.MsgTypId = ").Append(piMsgTypId)
        End If

        If piMsgSubTypId <> -1 Then
            strSql.Append(" AND Msg.MsgSubTypId = ").Append(piMsgSubTypId)
        End If

        If piSrcClsId <> -1 Then
            strSql.Append(" AND Msg.MsgSrcClsId = ").Append(piSrcClsId)
        End If

        If plSrcId <> -1 Then
            strSql.Append(" AND Msg.MsgSrcId = ").Append(plSrcId)
        End If

        ' A filter on an MT column drops the rows where the outer join found no target, because
        ' NULL never equals the value.
        If piTargetClsId <> -1 Then
            strSql.Append(" AND MT.TargetClsId = ").Append(piTargetClsId)
        End If
        If piTargetSubClsId <> -1 Then
            strSql.Append(" AND MT.TargetSubClsId = ").Append(piTargetSubClsId)
        End If
        If plTargetId <> -1 Then
            strSql.Append(" AND MT.TargetId = ").Append(plTargetId)
        End If

        ' List filters are pasted inside IN ( ) as given, so callers pass a ready SQL list such as
        ' "1,2,3". Only psResponderActive goes through GetQuoteForIn first.
        If psState <> "" Then
            strSql.Append(" AND Msg.State IN (").Append(psState).Append(") ")
        End If

        If psOriginatorActive <> "" Then
            strSql.Append(" AND Msg.OriginatorActive IN (").Append(psOriginatorActive).Append(") ")
        End If

        If psResponderActive <> "" Then
            strSql.Append(" AND MT.ResponderActive IN (").Append(clsFunctions.GetQuoteForIn(psResponderActive)).Append(") ")
        End If

        If piRating <> -1 Then
            strSql.Append(" AND Msg.Rating = ").Append(piRating)
        End If

        If piPriority <> -1 Then
            strSql.Append(" AND Msg.MsgPriority = ").Append(piPriority)
        End If

        If psCategoryID <> "" Then
            strSql.Append(" AND Msg.CategoryId IN (").Append(psCategoryID).Append(") ")
        End If

        ' The From and To bounds on creation date are both inclusive and independent, so either
        ' one can be given alone.
        If pdtFromDate <> #1/1/1900# Then
            strSql.Append(" AND Msg.MsgCreateDt >= ").Append(GetQuote(pdtFromDate, False))
        End If
        If pdtToDate <> #1/1/1900# Then
            strSql.Append(" AND Msg.MsgCreateDt <= ").Append(GetQuote(pdtToDate, False))
        End If

        ' Filters on the outer-joined CategoryMapping, so messages with no mapping are excluded
        ' when a department list is given.
        If psDeptIDs <> "" Then
            strSql.Append(" AND CM.DeptID IN (").Append(psDeptIDs).Append(") ")
        End If

        If psOriginatorState <> "" Then
            strSql.Append(" AND MF.OriginatorState IN (").Append(psOriginatorState).Append(") ")
        End If

        If psResponderState <> "" Then
            strSql.Append(" AND MF.ResponderState IN (").Append(psResponderState).Append(") ")
        End If

        If pdtInwardDateFrom <> #1/1/1900# Then
            strSql.Append(" AND MF.InwardDate >= ").Append(GetQuote(pdtInwardDateFrom, False))
        End If
        If pdtInwardDateTo <> #1/1/1900# Then
            strSql.Append(" AND MF.InwardDate <= ").Append(GetQuote(pdtInwardDateTo, False))
        End If
        If pdtOutwardDateFrom <> #1/1/1900# Then
            strSql.Append(" AND MF.OutwardDate >= ").Append(GetQuote(pdtOutwardDateFrom, False))
        End If
        If pdtOutwardDateTo <> #1/1/1900# Then
            strSql.Append(" AND MF.OutwardDate <= ").Append(GetQuote(pdtOutwardDateTo, False))
        End If

        '   action items related filteration
        If pdtStartDateFrom <> #1/1/1900# Then
            ' StartDate From is inclusive.
            strSql.Append(" AND MsgActionItem.StartDate >= ").Append(GetQuote(pdtStartDateFrom, False))
        End If
        If pdtStartDateTo <> #1/1/1900# Then
            ' This upper bound is strict: StartDate must be earlier than pdtStartDateTo, so an
            ' item starting exactly at that moment is not returned.
            strSql.Append(" AND MsgActionItem.StartDate < ").Append(GetQuote(pdtStartDateTo, False))
        End If

        ' psSortBy is inserted as written. For example, "Msg.MsgCreateDt" with pbSortAscending
        ' False gives " Order By Msg.MsgCreateDt DESC".
        If psSortBy <> "" Then
            If pbSortAscending Then
                strSql.Append(" Order By ").Append(psSortBy).Append(" ASC")
            Else
                strSql.Append(" Order By ").Append(psSortBy).Append(" DESC")
            End If
        End If

        ' Returns the first table of the result set.
        GetMessageActionItem = GetData(strSql.ToString(), "", Nothing, "DataSource").Tables(0)
    End Function

    ''' <summary>
    ''' Takes the same filters as GetMessageActionItem and applies them the same way. The select
    ''' list drops the category, parent-category and person columns and those joins. CategoryMapping
    ''' is still joined, so psDeptIDs keeps working.
    ''' </summary>
    Public Shared Function GetSiteVisitActionItem(Optional ByVal piMsgTypId As Integer = -1, _
                                        Optional ByVal piMsgSubTypId As Integer = -1, _
                                        Optional ByVal piSrcClsId As Integer = -1, _
                                        Optional ByVal plSrcId As Integer = -1, _
                                        Optional ByVal piTargetClsId As Integer = -1, _
                                        Optional ByVal piTargetSubClsId As Integer = -1, _
                                        Optional ByVal plTargetId As Integer = -1, _
                                        Optional ByVal psState As String = "", _
                                        Optional ByVal psOriginatorActive As String = "", _
                                        Optional ByVal psResponderActive As String = "", _
                                        Optional ByVal piRating As Integer = -1, _
                                        Optional ByVal piPriority As Integer = -1, _
                                        Optional ByVal psSortBy As String = "", _
                                        Optional ByVal pbSortAscending As Boolean = True, _
                                        Optional ByVal psCategoryID As String = "", _
                                        Optional ByVal pdtFromDate As Date = #1/1/1900#, _
                                        Optional ByVal pdtToDate As Date = #1/1/1900#, _
                                        Optional ByVal psDeptIDs As String = "", _
                                        Optional ByVal psOriginatorState As String = "", _
                                        Optional ByVal psResponderState As String = "", _
                                        Optional ByVal pdtInwardDateFrom As Date = #1/1/1900#, _
                                        Optional ByVal pdtInwardDateTo As Date = #1/1/1900#, _
                                        Optional ByVal pdtOutwardDateFrom As Date = #1/1/1900#, _
                                        Optional ByVal pdtOutwardDateTo As Date = #1/1/1900#, _
                                        Optional ByVal pdtStartDateFrom As Date = #1/1/1900#, _
                                        Optional ByVal pdtStartDateTo As Date = #1/1/1900#) As DataTable

        ' The capacity is only a starting size.
        Dim strSql As New System.Text.StringBuilder(300%)                  ' String Size 300 Initial capacity
        ' Each row carries only message, action, flow and target columns.
        strSql.Append("SELECT distinct Msg.MsgId,Msg.ThreadId, Msg.Subject, Msg.State, Msg.AlarmSent ") _
            .Append(",Msg.Rating , Msg.CategoryId, Msg.MsgMedium, Msg.MsgPriority ") _
            .Append(", Msg.MsgCreateDt, Msg.Resolved ") _
            .Append(", MsgActionItem.ActionID, MsgActionItem.ActionGrade, MsgActionItem.ActionMode, MsgActionItem.ActionStage ") _
            .Append(", MsgActionItem.ActionStatus, MsgActionItem.AssignTo, MsgActionItem.EndDate ") _
            .Append(", MsgActionItem.StartDate , MsgActionItem.ActionByID, MsgActionItem.Details, MsgActionItem.VisitedOn ") _
            .Append(",MT.TargetClsId,MT.TargetSubClsId,MT.TargetId, MT.ResponderActive, MT.TargetType, MT.SentDate ") _
            .Append(",MF.FlowId, MF.InwardNo, MF.OutwardNo,MF.InwardDate,MF.OutwardDate ") _
            .Append(",MF.FlowOrder,MF.OriginatorState,MF.ResponderState,MF.PrevFlowId ") _
            .Append("FROM Message Msg ") _
            .Append("INNER JOIN Message$ActionItem MsgActionItem ON Msg.MsgId = MsgActionItem.ActionId ") _
            .Append("LEFT OUTER JOIN CategoryMapping CM ON Msg.CategoryId = CM.CategoryID ") _
            .Append("LEFT OUTER JOIN Message_Flow MF ON Msg.MsgID = MF.MsgID ") _
            .Append("LEFT OUTER JOIN Message_Flow_Target MT ON Msg.MsgID = MT.MsgID AND MF.FlowId = MT.FlowId ") _
            .Append("WHERE MsgClsId = 6 AND MsgSubClsId = 1 ")

        If piMsgTypId <> -1 Then
            strSql.Append(" AND Msg.MsgTypId = ").Append(piMsgTypId)
        End If

        If piMsgSubTypId <> -1 Then
            strSql.Append(" AND Msg.MsgSubTypId = ").Append(piMsgSubTypId)
        End If

        If piSrcClsId <> -1 Then
            strSql.Append(" AND Msg.MsgSrcClsId = ").Append(piSrcClsId)
        End If

        If plSrcId <> -1 Then
            strSql.Append(" AND Msg.MsgSrcId = ").Append(plSrcId)
        End If

        ' Target filters drop rows without a matching outer-joined target, as above.
        If piTargetClsId <> -1 Then
            strSql.Append(" AND MT.TargetClsId = ").Append(piTargetClsId)
        End If
        If piTargetSubClsId <> -1 Then
            strSql.Append(" AND MT.TargetSubClsId = ").Append(piTargetSubClsId)
        End If
        If plTargetId <> -1 Then
            strSql.Append(" AND MT.TargetId = ").Append(plTargetId)
        End If

        ' The same raw IN-list rule as in GetMessageActionItem applies to every string filter
        ' here.
        If psState <> "" Then
            strSql.Append(" AND Msg.State IN (").Append(psState).Append(") ")
        End If

        If psOriginatorActive <> "" Then
            strSql.Append(" AND Msg.OriginatorActive IN (").Append(psOriginatorActive).Append(") ")
        End If

        If psResponderActive <> "" Then
            strSql.Append(" AND MT.ResponderActive IN (").Append(clsFunctions.GetQuoteForIn(psResponderActive)).Append(") ")
        End If

        If piRating <> -1 Then
            strSql.Append(" AND Msg.Rating = ").Append(piRating)
        End If

        If piPriority <> -1 Then
            strSql.Append(" AND Msg.MsgPriority = ").Append(piPriority)
        End If

        If psCategoryID <> "" Then
            strSql.Append(" AND Msg.CategoryId IN (").Append(psCategoryID).Append(") ")
        End If

        If pdtFromDate <> #1/1/1900# Then
            strSql.Append(" AND Msg.MsgCreateDt >= ").Append(GetQuote(pdtFromDate, False))
        End If
        If pdtToDate <> #1/1/1900# Then
            strSql.Append(" AND Msg.MsgCreateDt <= ").Append(GetQuote(pdtToDate, False))
        End If

        If psDeptIDs <> "" Then
            strSql.Append(" AND CM.DeptID IN (").Append(psDeptIDs).Append(") ")
        End If

        If psOriginatorState <> "" Then
            strSql.Append(" AND MF.OriginatorState IN (").Append(psOriginatorState).Append(") ")
        End If

        If psResponderState <> "" Then
            strSql.Append(" AND MF.ResponderState IN (").Append(psResponderState).Append(") ")
        End If

        If pdtInwardDateFrom <> #1/1/1900# Then
            strSql.Append(" AND MF.InwardDate >= ").Append(GetQuote(pdtInwardDateFrom, False))
        End If
        If pdtInwardDateTo <> #1/1/1900# Then
            strSql.Append(" AND MF.InwardDate <= ").Append(GetQuote(pdtInwardDateTo, False))
        End If
        If pdtOutwardDateFrom <> #1/1/1900# Then
            strSql.Append(" AND MF.OutwardDate >= ").Append(GetQuote(pdtOutwardDateFrom, False))
        End If
        If pdtOutwardDateTo <> #1/1/1900# Then
            strSql.Append(" AND MF.OutwardDate <= ").Append(GetQuote(pdtOutwardDateTo, False))
        End If

        '   action items related filteration
        If pdtStartDateFrom <> #1/1/1900# Then
            strSql.Append(" AND MsgActionItem.StartDate >= ").Append(GetQuote(pdtStartDateFrom, False))
        End If
        If pdtStartDateTo <> #1/1/1900# Then
            ' This upper bound is strict, as in GetMessageActionItem.
            strSql.Append(" AND MsgActionItem.StartDate < ").Append(GetQuote(pdtStartDateTo, False))
        End If

        If psSortBy <> "" Then
            If pbSortAscending Then
                strSql.Append(" Order By ").Append(psSortBy).Append(" ASC")
            Else
                strSql.Append(" Order By ").Append(psSortBy).Append(" DESC")
            End If
        End If

        ' Returns the first table of the result set.
        GetSiteVisitActionItem = GetData(strSql.ToString(), "", Nothing, "DataSource").Tables(0)
    End Function
    ''' <summary>
    ''' Narrow variant with seven filters plus sorting. The inner join to BP_ProposalMessages keeps
    ''' only messages that have a proposal row and adds PROPOSALID to each row.
    ''' </summary>
    Public Shared Function GetSiteActionData(Optional ByVal piMsgTypId As Integer = -1, _
                                        Optional ByVal piMsgSubTypId As Integer = -1, _
                                        Optional ByVal plSrcId As Integer = -1, _
                                        Optional ByVal plTargetId As Integer = -1, _
                                        Optional ByVal plActionMode As Integer = -1, _
                                        Optional ByVal pdtStartDateFrom As Date = #1/1/1900#, _
                                        Optional ByVal pdtStartDateTo As Date = #1/1/1900#, _
                                        Optional ByVal psSortBy As String = "", _
                                        Optional ByVal pbSortAscending As Boolean = True) As DataTable

        Dim strSql As New System.Text.StringBuilder(300%)                  ' String Size 300 Initial capacity
        ' The proposal table's name is built from GetDatabaseName("TCDataSource") and DBUser, not
        ' written out directly. The person columns come from OrgPerson__Info, joined on Id,
        ' instead of Person.
        strSql.Append("SELECT distinct PMSG.PROPOSALID as PROPOSALID,Msg.MsgId,Msg.ThreadId, Msg.Subject, Msg.State, Msg.AlarmSent ") _
            .Append(",Msg.Rating , Msg.CategoryId, Msg.MsgMedium, Msg.MsgPriority ") _
            .Append(", Msg.MsgCreateDt, Msg.Resolved ") _
            .Append(", MsgActionItem.ActionID, MsgActionItem.ActionGrade, MsgActionItem.ActionMode, MsgActionItem.ActionStage ") _
            .Append(", MsgActionItem.ActionStatus, MsgActionItem.AssignTo, MsgActionItem.EndDate ") _
            .Append(", MsgActionItem.StartDate , MsgActionItem.ActionByID, MsgActionItem.Details, MsgActionItem.VisitedOn ") _
            .Append(",OC.CategoryID,OC.CategoryName,OC.CategoryShortName,OC.Description ") _
            .Append(",OC.ParentID,OC2.CategoryName AS ParentCategoryName,OC.OrgID ") _
            .Append(",CM.DeptID,CM.Severity,CM.Nature ") _
            .Append(",MT.TargetClsId,MT.TargetSubClsId,MT.TargetId, MT.ResponderActive, MT.TargetType, MT.SentDate ") _
            .Append(",MF.FlowId, MF.InwardNo, MF.OutwardNo,MF.InwardDate,MF.OutwardDate ") _
            .Append(",MF.FlowOrder,MF.OriginatorState,MF.ResponderState,MF.PrevFlowId ") _
            .Append(",OrgP.Phone, OrgP.Mobile ") _
            .Append("FROM Message Msg ") _
            .Append("INNER JOIN Message$ActionItem MsgActionItem ON Msg.MsgId = MsgActionItem.ActionId ") _
            .Append("INNER JOIN " & GetDatabaseName("TCDataSource") & "." & DBUser & " BP_ProposalMessages PMSG ON PMSG.MESSAGEID = Msg.MSGID ") _
            .Append("LEFT OUTER JOIN CategoryMapping CM ON Msg.CategoryId = CM.CategoryID ") _
            .Append("LEFT OUTER JOIN ObjectCategory OC ON CM.CategoryID = OC.CategoryID ") _
            .Append("LEFT OUTER JOIN ObjectCategory OC2 ON OC.ParentID = OC2.CategoryID ") _
            .Append("LEFT OUTER JOIN Message_Flow MF ON Msg.MsgID = MF.MsgID ") _
            .Append("LEFT OUTER JOIN OrgPerson__Info OrgP ON Msg.MsgSrcId = OrgP.Id ") _
            .Append("LEFT OUTER JOIN Message_Flow_Target MT ON Msg.MsgID = MT.MsgID AND MF.FlowId = MT.FlowId ") _
            .Append("WHERE MsgClsId = 6 AND MsgSubClsId = 1 ")

        If piMsgTypId <> -1 Then
            strSql.Append(" AND Msg.MsgTypId = ").Append(piMsgTypId)
        End If

        If piMsgSubTypId <> -1 Then
            strSql.Append(" AND Msg.MsgSubTypId = ").Append(piMsgSubTypId)
        End If


        ' Source and target ids use -1 as "not filtered", like the other queries.
        If plSrcId <> -1 Then
            strSql.Append(" AND Msg.MsgSrcId = ").Append(plSrcId)
        End If

        If plTargetId <> -1 Then
            strSql.Append(" AND MT.TargetId = ").Append(plTargetId)
        End If

        ' ActionMode is compared unqualified and by equality, so a combined Action_Mode value only
        ' matches rows stored with exactly that combination.
        If plActionMode <> -1 Then
            strSql.Append(" AND ActionMode = ").Append(plActionMode)
        End If

        '   action items related filteration
        If pdtStartDateFrom <> #1/1/1900# Then
            ' From is inclusive here and the To bound below is strict, matching the other two
            ' queries.
            strSql.Append(" AND MsgActionItem.StartDate >= ").Append(GetQuote(pdtStartDateFrom, False))
        End If
        If pdtStartDateTo <> #1/1/1900# Then
            strSql.Append(" AND MsgActionItem.StartDate < ").Append(GetQuote(pdtStartDateTo, False))
        End If

        If psSortBy <> "" Then
            If pbSortAscending Then
                strSql.Append(" Order By ").Append(psSortBy).Append(" ASC")
            Else
                strSql.Append(" Order By ").Append(psSortBy).Append(" DESC")
            End If
        End If

        GetSiteActionData = GetData(strSql.ToString(), "", Nothing, "DataSource").Tables(0)
    End Function
    ''' <summary>
    ''' Site-visit query. The inner joins to B_ProjectSiteVisits and B_ProjectDetails keep only
    ''' action items that have a site visit whose proposal has project details. Each date pair
    ''' becomes one BETWEEN clause through GetDateRangeFilteration. psSiteVisitStatus uses "-1" as
    ''' its "not filtered" value.
    ''' </summary>
    Public Shared Function B_GetMessageActionItem(Optional ByVal piMsgTypId As Integer = -1, _
                                                  Optional ByVal piMsgSubTypId As Integer = -1, _
                                                  Optional ByVal piSrcClsId As Integer = -1, _
                                                  Optional ByVal plSrcId As Integer = -1, _
                                                  Optional ByVal plTargetId As Integer = -1, _
                                                  Optional ByVal psState As String = "", _
                                                  Optional ByVal piActionId As Integer = -1, _
                                                  Optional ByVal psOriginatorActive As String = "", _
                                                  Optional ByVal psResponderActive As String = "", _
                                                  Optional ByVal pdtFromDate As Date = #1/1/1900#, _
                                                  Optional ByVal pdtToDate As Date = #1/1/1900#, _
                                                  Optional ByVal psDeptIDs As String = "", _
                                                  Optional ByVal psOriginatorState As String = "", _
                                                  Optional ByVal psResponderState As String = "", _
                                                  Optional ByVal pdtInwardDateFrom As Date = #1/1/1900#, _
                                                  Optional ByVal pdtInwardDateTo As Date = #1/1/1900#, _
                                                  Optional ByVal pdtOutwardDateFrom As Date = #1/1/1900#, _
                                                  Optional ByVal pdtOutwardDateTo As Date = #1/1/1900#, _
                                                  Optional ByVal pdtStartDateFrom As Date = #1/1/1900#, _
                                                  Optional ByVal pdtStartDateTo As Date = #1/1/1900#, _
                                                  Optional ByVal psSiteVisitStatus As String = "-1", _
                                                  Optional ByVal psSortBy As String = "", _
                                                  Optional ByVal pbSortAscending As Boolean = True, _
                                                  Optional ByVal pdtDueDateFrom As Date = #1/1/1900#, _
                                                  Optional ByVal pdtDueDateTo As Date = #1/1/1900#) As DataTable

        Dim strSql As New System.Text.StringBuilder(300%)                  ' String Size 300 Initial capacity
        ' Field1 to Field7 and PinCode are wrapped in IsNull, so missing values come back as empty
        ' strings. Both MsgActionItem.VisitedOn and PS.VisitedOn are selected.
        strSql.Append("SELECT distinct MsgActionItem.ActionID, Msg.MsgId,Msg.ThreadId, Msg.Subject, Msg.State, Msg.AlarmSent ") _
            .Append(",Msg.Rating , Msg.CategoryId, Msg.MsgMedium, Msg.MsgPriority ") _
            .Append(",Msg.MsgCreateDt, Msg.Resolved ") _
            .Append(",MsgActionItem.ActionGrade, MsgActionItem.ActionMode, MsgActionItem.ActionStage ") _
            .Append(",MsgActionItem.ActionStatus, MsgActionItem.AssignTo, MsgActionItem.EndDate ") _
            .Append(",MsgActionItem.StartDate , MsgActionItem.ActionByID, MsgActionItem.Details, MsgActionItem.VisitedOn ") _
            .Append(",MT.TargetClsId,MT.TargetSubClsId,MT.TargetId, MT.ResponderActive, MT.TargetType, MT.SentDate ") _
            .Append(",MF.FlowId, MF.InwardNo, MF.OutwardNo,MF.InwardDate,MF.OutwardDate ") _
            .Append(",MF.FlowOrder,MF.OriginatorState,MF.ResponderState,MF.PrevFlowId ") _
            .Append(",P.Phone, P.Mobile, P.Name, BP.OwnerName, BP.Owner_ContactNo, BP.Owner_EmailId, IsNull(Field1,'') as Field1 ") _
            .Append(",IsNull(Field2,'') as Field2, IsNull(Field3,'') as Field3, IsNull(Field4,'') as Field4, IsNull(Field5,'') as Field5 ") _
            .Append(",IsNull(Field6,'') as Field6, IsNull(Field7,'') as Field7, IsNull(PinCode,'') as PinCode, BP.ProposalId, ") _
            .Append(" PS.Duedate, PS.VisitedOn, PS.Status as SiteVisitStatus FROM Message Msg ") _
            .Append("INNER JOIN Message$ActionItem MsgActionItem ON Msg.MsgId = MsgActionItem.ActionId ") _
            .Append("LEFT OUTER JOIN CategoryMapping CM ON Msg.CategoryId = CM.CategoryID ") _
            .Append("INNER JOIN B_ProjectSiteVisits PS ON PS.ActionId = MsgActionItem.ActionId ") _
            .Append("INNER JOIN B_ProjectDetails BP ON  BP.ProposalId  = PS.ProposalID ") _
            .Append("LEFT OUTER JOIN B_SiteInformation SI ON SI.ProposalId = BP.ProposalId ") _
            .Append("LEFT OUTER JOIN Message_Flow MF ON Msg.MsgID = MF.MsgID ") _
            .Append("LEFT OUTER JOIN Person P ON P.PersonId = BP.ApplicantId ") _
            .Append("LEFT OUTER JOIN Message_Flow_Target MT ON Msg.MsgID = MT.MsgID AND MF.FlowId = MT.FlowId ") _
            .Append("WHERE MsgClsId = 6 AND MsgSubClsId = 1 ")

        If piMsgTypId <> -1 Then
            strSql.Append(" AND Msg.MsgTypId = ").Append(piMsgTypId)
        End If

        If piMsgSubTypId <> -1 Then
            strSql.Append(" AND Msg.MsgSubTypId = ").Append(piMsgSubTypId)
        End If

        If piSrcClsId <> -1 Then
            strSql.Append(" AND Msg.MsgSrcClsId = ").Append(piSrcClsId)
        End If

        If plSrcId <> -1 Then
            strSql.Append(" AND Msg.MsgSrcId = ").Append(plSrcId)
        End If

        If plTargetId <> -1 Then
            strSql.Append(" AND MT.TargetId = ").Append(plTargetId)
        End If

        If psState <> "" Then
            strSql.Append(" AND Msg.State IN (").Append(psState).Append(") ")
        End If

        ' A single action id, wrapped in IN ( ) like the list filters.
        If piActionId <> -1 Then
            strSql.Append(" AND MsgActionItem.ActionId IN (").Append(piActionId).Append(") ")
        End If

        If psOriginatorActive <> "" Then
            strSql.Append(" AND Msg.OriginatorActive IN (").Append(psOriginatorActive).Append(") ")
        End If

        If psResponderActive <> "" Then
            strSql.Append(" AND MT.ResponderActive IN (").Append(clsFunctions.GetQuoteForIn(psResponderActive)).Append(") ")
        End If

        ' One bound is enough, because GetDateRangeFilteration fills the missing side. Given only
        ' pdtToDate, the range runs from the sentinel start to the last second of that day.
        If pdtFromDate <> #1/1/1900# Or pdtToDate <> #1/1/1900# Then
            strSql.Append(GetDateRangeFilteration(pdtFromDate, pdtToDate, "Msg.MsgCreateDt", " AND ", " BETWEEN "))
        End If

        If psDeptIDs <> "" Then
            strSql.Append(" AND CM.DeptID IN (").Append(psDeptIDs).Append(") ")
        End If

        If psOriginatorState <> "" Then
            strSql.Append(" AND MF.OriginatorState IN (").Append(psOriginatorState).Append(") ")
        End If

        If psResponderState <> "" Then
            strSql.Append(" AND MF.ResponderState IN (").Append(psResponderState).Append(") ")
        End If

        If pdtInwardDateFrom <> #1/1/1900# Or pdtInwardDateTo <> #1/1/1900# Then
            strSql.Append(GetDateRangeFilteration(pdtInwardDateFrom, pdtInwardDateTo, "MF.InwardDate", " AND ", " BETWEEN "))
        End If

        If pdtOutwardDateFrom <> #1/1/1900# Or pdtOutwardDateTo <> #1/1/1900# Then
            strSql.Append(GetDateRangeFilteration(pdtOutwardDateFrom, pdtOutwardDateTo, "MF.OutwardDate", " AND ", " BETWEEN "))
        End If

        ' Status values are inserted as a raw list, e.g. "1,3".
        If psSiteVisitStatus <> "-1" Then
            strSql.Append(" AND PS.Status IN (").Append(psSiteVisitStatus).Append(") ")
        End If

        '   action items related filteration
        If pdtStartDateFrom <> #1/1/1900# Or pdtStartDateTo <> #1/1/1900# Then
            ' Unlike the strict < in the other queries, the BETWEEN range here includes the whole
            ' end day.
            strSql.Append(GetDateRangeFilteration(pdtStartDateFrom, pdtStartDateTo, "MsgActionItem.StartDate", " AND ", " BETWEEN "))
        End If

        If pdtDueDateFrom <> #1/1/1900# Or pdtDueDateTo <> #1/1/1900# Then
            ' The due date comes from the site-visit row, not from the action item.
            strSql.Append(GetDateRangeFilteration(pdtDueDateFrom, pdtDueDateTo, "PS.Duedate", " AND ", " BETWEEN "))
        End If

        If psSortBy <> "" Then
            If pbSortAscending Then
                strSql.Append(" Order By ").Append(psSortBy).Append(" ASC")
            Else
                strSql.Append(" Order By ").Append(psSortBy).Append(" DESC")
            End If
        End If

        ' The same data access call as the other queries, qualified with the class name.
        B_GetMessageActionItem = clsDataAccessFunctions.GetData(strSql.ToString(), "", Nothing, "DataSource").Tables(0)
    End Function

    ''' <summary>
    ''' Returns one BETWEEN clause for the given column, or an empty string when both dates are the
    ''' sentinel default. The start is taken at midnight and the end at 23:59:59, so the whole end
    ''' day is included. A sentinel end becomes Date.MaxValue, leaving the range open above.
    ''' </summary>
    Public Shared Function GetDateRangeFilteration(ByVal pdtStartDate As Date, ByVal pdtEndDate As Date, ByVal psDatabaseFieldName As String, Optional ByVal psOperator As String = " AND ", Optional ByVal psRangeOperator As String = " BETWEEN ") As String
        Dim strSQL As String = ""
        ' The provider type is upper-cased, so "oracle" in any case gets the TO_DATE form; every
        ' other value falls through to Case Else.
        Select Case UCase(clsDataAccessFunctions.GetDataSourceType)
            Case "ORACLE"
                ' Repeats the caller's guard, so a call with two sentinel dates returns "".
                If pdtStartDate <> #1/1/1900# Or pdtEndDate <> #1/1/1900# Then

                    ' Each bound is text wrapped in TO_DATE with the mask 'mm-dd-yyyy HH24:MI:SS',
                    ' which matches the MM-dd-yyyy HH:mm:ss layout of the formatted strings. A
                    ' start of Nothing (Date's default, DateTime.MinValue) is replaced by a fixed
                    ' literal. An end of Nothing becomes the unquoted expression Date(GetDate()).
                    strSQL = strSQL & " " & psOperator & psDatabaseFieldName & " " & psRangeOperator & " TO_DATE(" & _
                                  clsFunctions.GetQuote(IIf(pdtStartDate = Nothing, " 1-1-1900", pdtStartDate.ToString("MM-dd-yyyy 00:00:00"))) & _
                                     ",'mm-dd-yyyy HH24:MI:SS')" & " AND TO_DATE(" & _
                                  IIf(pdtEndDate = Nothing, " Date(GetDate()) ", clsFunctions.GetQuote(CDate(IIf(pdtEndDate = #1/1/1900#, Date.MaxValue, pdtEndDate)).ToString("MM-dd-yyyy 23:59:59"), False)) & _
                                     ",'mm-dd-yyyy HH24:MI:SS')" & vbNewLine

                End If
            Case Else
                If pdtStartDate <> #1/1/1900# Or pdtEndDate <> #1/1/1900# Then

                    ' Same shape without TO_DATE. For column F, start D and end E, the result
                    ' reads " AND F BETWEEN ", then D at 00:00:00.000 and E at 23:59:59.000 (each
                    ' passed through GetQuote), and ends with a newline.
                    strSQL = strSQL & " " & psOperator & psDatabaseFieldName & " " & psRangeOperator & " " & _
                                  clsFunctions.GetQuote(IIf(pdtStartDate = Nothing, " 1-1-1900", pdtStartDate.ToString("MM-dd-yyyy 00:00:00.000"))) _
                                    & " AND " & IIf(pdtEndDate = Nothing, " Date(GetDate()) ", _
                                     clsFunctions.GetQuote(CDate(IIf(pdtEndDate = #1/1/1900#, Date.MaxValue, pdtEndDate)).ToString("MM-dd-yyyy 23:59:59.000"), False)) & vbNewLine

                End If
        End Select
        ' Callers append the result straight after their WHERE text, which is why it starts with
        ' the operator.
        Return strSQL
    End Function

End Class
