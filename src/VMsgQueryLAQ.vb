' Keeps one detail row per query message of class 6, subclass 1 in the Message$Query_LAQDetails
' table. Create, update and delete each run a base-class step first and then their own SQL on the
' detail table, keyed by LeafID. They commit or roll back through mbIsTransactionOn, and they
' report failure only through VErr. Reads join the detail table to Message and Message$Query:
' GetLAQById copies one row into a new object through IniSql and IniLAQ, GetMessageLAQ returns a
' filtered, optionally sorted DataTable, and GetThreadIdByLetterNo finds a thread by letter
' number. Comma-separated filter lists pass through InListValues, which rejects any list whose
' items are not numbers or quoted literals.
Imports CSMsgFLow.clsMsgCommon
Imports System.text
imports RALNETEC.DataAccess

Public Class VMsgQueryLAQ
    Inherits VMsgQuery

#Region " Private Declarations "
    ''' <summary>
    ''' These backing fields hold one value per detail-table column: the insert and update
    ''' statements read them through the properties, and IniLAQ fills them from a fetched row.
    ''' </summary>
    Private msLAQNo As String
    Private miTehsilCode As Integer
    Private miHouseNo As Integer
    ''' <summary>
    ''' Held as a Byte, so a stored SessionType above 255 cannot be loaded into it; IniLAQ skips
    ''' that assignment and the field keeps its earlier value.
    ''' </summary>
    Private mbtSessionType As Byte
    Private miLAQYear As Integer
    Private msLetterNo As String
    Private msSection_Desk As String
    Private mdtQueryDate As Date
    Private msSourceMemberNames As String
    Private msConstituencyNames As String
    Private msTargetConstituency As String
    Private msSentToPWDBy As String
    Public AlternativeChanged As Boolean
#End Region

#Region " Constructors/Destructor "
    '*-----------------------------------------------------------------------------------------------------------*
    '* Procedure Name        :   New
    '* Description           :   Initializes objects of VMsgQueryLAQ class.
    '* Arguments             :   None
    '* Return Value          :   None
    '* Modification History  :
    '*-----------------------------------------------------------------------------------------------------------*
    '* Date          Reason
    '*-----------------------------------------------------------------------------------------------------------*
    '* 10/02/2004    Created
    '*------------------------------------------------------------------------------------------------------------
    Public Sub New()
        ' ClassID 6 and SubClassID 1 are the same pair that GetMessageLAQ hard-codes in its WHERE
        ' clause, so saved rows are listed there only while the two stay in step. TypeID and
        ' SubTypeID start at 0 until CreateLAQByType or IniLAQ sets them.
        ClassID = 6
        SubClassID = 1
        TypeID = 0
        SubTypeID = 0
    End Sub
#End Region

#Region " Public Sub "
    '------Inserts LAQ along with child classes in the database
    '*-----------------------------------------------------------------------------------------------------------*
    '* Procedure Name        :   CreateLAQByType
    '* Description           :   Creates Message$Query_LAQDetails records
    '*                           and child classes if any.
    '* Arguments             :   pbtType, pbtSubType
    '* Return Value          :   None
    '* Modification History  :
    '*-----------------------------------------------------------------------------------------------------------*
    '* Date          Reason 
    '*-----------------------------------------------------------------------------------------------------------*
    '* 09/02/2004    Created
    '*-----------------------------------------------------------------------------------------------------------*
    Public Sub CreateLAQByType(ByVal pbtType As Byte, ByVal pbtSubType As Byte)

        ' The type pair is assigned before either create step runs, so both steps see the
        ' requested values rather than the 0 defaults from the constructor.
        TypeID = pbtType
        SubTypeID = pbtSubType
        Try
            ' CreateQuery must run before the detail insert, because CreateWithNoTransaction reads
            ' Me.LeafID as the LAQQryId key at the moment it runs.
            Me.CreateQuery()
            Me.CreateWithNoTransaction()
            ' The commit is reached only when both create steps finished without throwing.
            clsMsgCommon.CommitTransaction(mbIsTransactionOn)
        Catch e As Exception
            ' A failure in either step is logged, rolled back and turned into error code 1 on
            ' VErr. The exception is not rethrown, so callers learn of the failure only by
            ' checking VErr.
            RALNETEC.DataAccess.clsFunctions.ErrorLog(Today, "VMsgQueryLAQ", "VMsgQueryLAQ", "CreateLAQByType", e.Message)
            clsMsgCommon.RollBackTransaction(mbIsTransactionOn)
            VErr = New CoServer.VError
            VErr.SetErrorMsg(1, GetErrorMessage(1))
        Finally

        End Try

    End Sub
    ''' <summary>
    ''' Builds a single INSERT with thirteen columns and thirteen values in matching order, so a
    ''' column added to one list must be added at the same position in the other. Numeric fields are
    ''' appended as plain text, and the text and date fields pass through GetQuote. No commit or
    ''' rollback happens here; the calling method finishes the transaction.
    ''' </summary>
    Protected Sub CreateWithNoTransaction()
        Dim sSql As New StringBuilder(200)

        sSql.Append("INSERT INTO Message$Query_LAQDetails(")
        sSql.Append("LAQQryId, LAQNo, ")
        sSql.Append("TehsilCode, HouseNo, SessionType, LAQYear, LetterNo, Section_Desk, ")
        sSql.Append("QueryDate, SourceMemberName,ConstituencyNames,TargetConstituency,SentToPWDBy ) VALUES(")
        ' LeafID becomes LAQQryId, the key that every read, update and delete here filters on and
        ' that the reads join to Msg.MsgId and MsgQry.QryId.
        sSql.Append(Me.LeafID).Append(", ")
        sSql.Append(clsFunctions.GetQuote(LAQNo, False)).Append(", ")
        sSql.Append(TehsilCode).Append(", ")
        sSql.Append(HouseNo).Append(", ")
        ' The Byte is written as its number; for example, a SessionType of 2 appends "2, ".
        sSql.Append(SessionType).Append(", ")
        sSql.Append(LAQYear).Append(", ")
        sSql.Append(clsFunctions.GetQuote(LetterNo, False)).Append(", ")
        sSql.Append(clsFunctions.GetQuote(Section_Desk, False)).Append(", ")
        sSql.Append(clsFunctions.GetQuote(QueryDate, False)).Append(", ")
        sSql.Append(clsFunctions.GetQuote(SourceMemberNames, False)).Append(", ")
        sSql.Append(clsFunctions.GetQuote(ConstituencyNames, False)).Append(", ")
        sSql.Append(clsFunctions.GetQuote(TargetConstituency, False)).Append(", ")
        sSql.Append(clsFunctions.GetQuote(SentToPWDBy, False)).Append(" ")
        sSql.Append(")")

        clsDataAccessFunctions.AddData(sSql.ToString, "Message$Query_LAQDetails", "DataSource")
    End Sub

    ''' <summary>
    ''' Runs the base Update first and the detail UPDATE second, then commits. A failure in either
    ''' is logged, rolled back and reported only through VErr, never rethrown.
    ''' </summary>
    Public Overrides Sub Update()
        Try
            MyBase.Update()
            Me.UpdateWithNoTransaction()
            clsMsgCommon.CommitTransaction(mbIsTransactionOn)
        Catch e As Exception
            RALNETEC.DataAccess.clsFunctions.ErrorLog(Today, "VMsgQueryLAQ", "VMsgQueryLAQ", "Update", e.Message)
            clsMsgCommon.RollBackTransaction(mbIsTransactionOn)
            VErr = New CoServer.VError
            VErr.SetErrorMsg(1, GetErrorMessage(1))
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Writes the current value of every detail property, changed or not, so the object should be
    ''' fully loaded (for example through GetLAQById) before this runs. LAQQryId itself is never
    ''' changed.
    ''' </summary>
    Protected Sub UpdateWithNoTransaction()
        Dim sSql As New StringBuilder(300)

        sSql.Append("UPDATE Message$Query_LAQDetails SET ")
        sSql.Append("LAQNo = ").Append(clsFunctions.GetQuote(LAQNo, False)).Append(", ")
        sSql.Append("TehsilCode = ").Append(clsFunctions.GetQuote(CType(TehsilCode, String), False)).Append(", ")
        sSql.Append("HouseNo = ").Append(HouseNo).Append(", ")
        sSql.Append("SessionType =").Append(SessionType).Append(", ")
        sSql.Append("LAQYear=").Append(LAQYear).Append(", ")
        sSql.Append("LetterNo =").Append(clsFunctions.GetQuote(LetterNo, False)).Append(", ")
        sSql.Append("Section_Desk=").Append(clsFunctions.GetQuote(Section_Desk, False)).Append(", ")
        sSql.Append("QueryDate = ").Append(clsFunctions.GetQuote(QueryDate, False)).Append(", ")
        sSql.Append("SourceMemberName = ").Append(clsFunctions.GetQuote(SourceMemberNames, False)).Append(", ")
        sSql.Append("ConstituencyNames = ").Append(clsFunctions.GetQuote(ConstituencyNames, False)).Append(", ")
        sSql.Append("TargetConstituency = ").Append(clsFunctions.GetQuote(TargetConstituency, False)).Append(", ")
        sSql.Append("SentToPWDBy = ").Append(clsFunctions.GetQuote(SentToPWDBy, False)).Append(" ")
        ' Only the row whose LAQQryId equals LeafID is touched; if no such row exists, the
        ' statement affects no rows.
        sSql.Append(" Where LAQQryId=").Append(Me.LeafID)

        clsDataAccessFunctions.UpdateData(sSql.ToString, "DataSource")

    End Sub

    ''' <summary>
    ''' The base Delete runs before the detail delete, inside the same Try, so a failure in either
    ''' step rolls the transaction back and leaves VErr set instead of throwing.
    ''' </summary>
    Public Overrides Sub Delete()
        Try
            MyBase.Delete()
            Me.DeleteWithNoTransaction()
            clsMsgCommon.CommitTransaction(mbIsTransactionOn)
        Catch e As Exception
            RALNETEC.DataAccess.clsFunctions.ErrorLog(Today, "VMsgQueryLAQ", "VMsgQueryLAQ", "UpdateWithNoTransaction", e.Message)
            clsMsgCommon.RollBackTransaction(mbIsTransactionOn)
            VErr = New CoServer.VError
            VErr.SetErrorMsg(1, GetErrorMessage(1))
        Finally

        End Try

    End Sub

    Protected Sub DeleteWithNoTransaction()

        Dim sSql As String

        ' Removes the single detail row keyed by LeafID; the rows in Message and Message$Query are
        ' left to the base Delete called just before.
        sSql = "DELETE FROM Message$Query_LAQDetails WHERE LAQQryId=" & Me.LeafID & vbCrLf

        RALNETEC.DataAccess.clsDataAccessFunctions.DeleteData(sSql, "DataSource")
    End Sub


    '*-----------------------------------------------------------------------------------------------------------*
    '* Procedure Name        :   GetLAQById
    '* Description           :   Fetches VMsgQueryLAQ based on LAQ Id.
    '* Arguments             :   LAQId.
    '* Return Value          :   VMsgQueryLAQ
    '* Modification History  :
    '*-----------------------------------------------------------------------------------------------------------*
    '* Date          Reason
    '*-----------------------------------------------------------------------------------------------------------*
    '*               Created
    '*-----------------------------------------------------------------------------------------------------------*
    Public Function GetLAQById(ByVal piLeafId As Integer) As VMsgQueryLAQ
        Dim sSQL As String
        Dim myDataTable As New DataTable

        ' IniSql supplies only the column list, so this FROM clause must declare the aliases Msg,
        ' MsgQryLAQ and MsgQry that it uses. Because all joins are INNER, an id with no row in any
        ' one of the three tables returns nothing.
        sSql = IniSql & " FROM Message$Query_LAQDetails MsgQryLAQ INNER JOIN Message Msg ON MsgQryLAQ.LAQQryId = Msg.MsgId " & _
                " INNER JOIN Message$Query MsgQry ON MsgQryLAQ.LAQQryId = MsgQry.QryId "
        sSql = sSql & " WHERE LAQQryId=" & piLeafId

        ' Only the first table of the returned data set is read.
        myDataTable = RALNETEC.DataAccess.clsDataAccessFunctions.GetData(sSql, "", Nothing, "DataSource").Tables(0)

        With myDataTable
            ' Returns Nothing when no row matches, so callers must check for Nothing before using
            ' the result.
            If .Rows.Count = 0 Then Return Nothing
            ' A new object is filled instead of Me, so the instance this is called on is left
            ' unchanged; if several rows come back, only the first is copied.
            Dim objLAQ As New VMsgQueryLAQ

            IniLAQ(objLAQ, myDataTable.Rows(0))
            Return objLAQ
        End With

    End Function

    '*-----------------------------------------------------------------------------------------------------------*
    '* Procedure Name        :   GetMessageLAQ
    '* Description           :   Gets a collection of LAQ Messages
    '* Arguments             :   Multiple filters.
    '* Return Value          :   Data Table of LAQ Messages.
    '* Modification History  :
    '*-----------------------------------------------------------------------------------------------------------*
    '* Date          Reason
    '*-----------------------------------------------------------------------------------------------------------*
    '*               Created
    '*-----------------------------------------------------------------------------------------------------------*
    Public Function GetMessageLAQ( _
        Optional ByVal piMsgTypId As Integer = -1, _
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
        Optional ByVal pdtFromDate As DateTime = #1/1/1900#, _
        Optional ByVal pdtToDate As DateTime = #1/1/1900#, _
        Optional ByVal psDeptIDs As String = "", _
        Optional ByVal piIsReply As Integer = -1, _
        Optional ByVal psTehsilCode As String = "", _
        Optional ByVal psHouseNo As String = "", _
        Optional ByVal psSessionType As String = "", _
        Optional ByVal psLAQYear As String = "", _
        Optional ByVal psOriginatorState As String = "", _
        Optional ByVal psResponderState As String = "", _
        Optional ByVal pdtInwardDateFrom As Date = #1/1/1900#, _
        Optional ByVal pdtInwardDateTo As Date = #1/1/1900#, _
        Optional ByVal pdtOutwardDateFrom As Date = #1/1/1900#, _
        Optional ByVal pdtOutwardDateTo As Date = #1/1/1900# _
        ) As DataTable

        ' Each optional argument has a sentinel that leaves its filter out: -1 for numbers, an
        ' empty string for lists and #1/1/1900# for dates, so those exact values can never be
        ' filtered for. Every other value adds one AND clause in the fixed order below. For
        ' example, psState "1,2" and piRating 3 append " AND Msg.State IN (1,2) " and then " AND
        ' Msg.Rating = 3".
        Dim sSql As New StringBuilder(300)


        sSql.Append("SELECT Msg.MsgId,Msg.ThreadId, Msg.Subject, Msg.State, Msg.AlarmSent ").Append(vbCrLf)
        sSql.Append(",Msg.Rating , Msg.CategoryId, Msg.MsgMedium, Msg.MsgPriority ").Append(vbCrLf)
        sSql.Append(", Msg.MsgCreateDt, Msg.Resolved ").Append(vbCrLf)

        sSql.Append(",MsgQryLAQ.LAQNo, MsgQryLAQ.TehsilCode, MsgQryLAQ.HouseNo, MsgQryLAQ.SessionType ").Append(vbCrLf)
        sSql.Append(",MsgQryLAQ.LAQYear, MsgQryLAQ.LetterNo ").Append(vbCrLf)
        sSql.Append(",MsgQryLAQ.Section_Desk,MsgQryLAQ.QueryDate").Append(vbCrLf)
        sSql.Append(",MsgQryLAQ.SourceMemberName,MsgQryLAQ.ConstituencyNames,MsgQryLAQ.TargetConstituency,MsgQryLAQ.SentToPWDBy ").Append(vbCrLf)

        sSql.Append(", MsgQry.IsReply ").Append(vbCrLf)

        sSql.Append(",OC.CategoryID,OC.CategoryName,OC.CategoryShortName,OC.Description ").Append(vbCrLf)
        sSql.Append(",OC.ParentID,OC2.CategoryName AS ParentCategoryName,OC.OrgID ").Append(vbCrLf)

        sSql.Append(",CM.DeptID,CM.Severity,CM.Nature ").Append(vbCrLf)
        sSql.Append(",MT.TargetClsId,MT.TargetSubClsId,MT.TargetId, MT.ResponderActive, MT.TargetType, MT.SentDate  ").Append(vbCrLf)
        sSql.Append(",MF.FlowId, MF.InwardNo, MF.OutwardNo,MF.InwardDate,MF.OutwardDate ").Append(vbCrLf)
        sSql.Append(",MF.FlowOrder,MF.OriginatorState,MF.ResponderState,MF.PrevFlowId ").Append(vbCrLf)

        sSql.Append("FROM Message Msg ").Append(vbCrLf)

        sSql.Append("INNER JOIN Message$Query MsgQry ON Msg.MsgId = MsgQry.QryId").Append(vbCrLf)
        ' The two INNER joins keep only messages that have both a Message$Query row and a detail
        ' row.
        sSql.Append("INNER JOIN Message$Query_LAQDetails MsgQryLAQ ON Msg.MsgId = MsgQryLAQ.LAQQryId").Append(vbCrLf)

        ' The LEFT joins add category, flow and target columns, so a message with several
        ' Message_Flow rows comes back once per flow, and a message with none still appears with
        ' NULL flow columns.
        sSql.Append("LEFT OUTER JOIN CategoryMapping CM ON Msg.CategoryId = CM.CategoryID ").Append(vbCrLf)
        sSql.Append("LEFT OUTER JOIN ObjectCategory OC ON CM.CategoryID = OC.CategoryID ").Append(vbCrLf)
        sSql.Append("LEFT OUTER JOIN ObjectCategory OC2 ON OC.ParentID = OC2.CategoryID ").Append(vbCrLf)
        ' The target join matches on both MsgID and FlowId, so each flow row pairs only with its
        ' own targets; the WHERE clause fixes class 6 and subclass 1.
        sSql.Append("LEFT OUTER JOIN Message_Flow MF ON Msg.MsgID = MF.MsgID ").Append("LEFT OUTER JOIN Message_Flow_Target MT ON Msg.MsgID = MT.MsgID AND MF.FlowId = MT.FlowId ").Append("WHERE MsgClsId = 6 AND MsgSubClsId = 1 ").Append(vbCrLf)

        If piMsgTypId <> -1 Then sSql.Append(" AND Msg.MsgTypId = ").Append(piMsgTypId)
        If piMsgSubTypId <> -1 Then sSql.Append(" AND Msg.MsgSubTypId = ").Append(piMsgSubTypId)
        If piSrcClsId <> -1 Then sSql.Append(" AND Msg.MsgSrcClsId = ").Append(piSrcClsId)
        If plSrcId <> -1 Then sSql.Append(" AND Msg.MsgSrcId = ").Append(plSrcId)

        ' A filter on an MT or MF column drops rows where the outer join found no match, because
        ' NULL fails every comparison.
        If piTargetClsId <> -1 Then sSql.Append(" AND MT.TargetClsId = ").Append(piTargetClsId)
        If piTargetSubClsId <> -1 Then sSql.Append(" AND MT.TargetSubClsId = ").Append(piTargetSubClsId)
        If plTargetId <> -1 Then sSql.Append(" AND MT.TargetId = ").Append(plTargetId)
        ' String lists go through InListValues, which throws ArgumentException for a malformed
        ' list. This method has no handler, so that exception reaches the caller.
        If psState <> "" Then sSql.Append(" AND Msg.State IN (").Append(InListValues(psState)).Append(") ")
        If psOriginatorActive <> "" Then sSql.Append(" AND Msg.OriginatorActive IN (").Append(InListValues(psOriginatorActive)).Append(") ")
        ' ResponderActive is the one list passed to GetQuoteForIn instead of InListValues.
        If psResponderActive <> "" Then sSql.Append(" AND MT.ResponderActive IN (").Append(RALNETEC.DataAccess.clsFunctions.GetQuoteForIn(psResponderActive)).Append(") ")
        If piRating <> -1 Then sSql.Append(" AND Msg.Rating = ").Append(piRating)
        If piPriority <> -1 Then sSql.Append(" AND Msg.MsgPriority = ").Append(piPriority)
        If psCategoryID <> "" Then sSql.Append(" AND Msg.CategoryId IN (").Append(InListValues(psCategoryID)).Append(") ")
        ' Both bounds are inclusive, and supplying only one gives an open-ended range; the inward
        ' and outward date pairs below follow the same rule.
        If pdtFromDate <> #1/1/1900# Then sSql.Append(" AND Msg.MsgCreateDt >= ").Append(RALNETEC.DataAccess.clsFunctions.GetQuote(pdtFromDate, False))
        If pdtToDate <> #1/1/1900# Then sSql.Append(" AND Msg.MsgCreateDt <= ").Append(RALNETEC.DataAccess.clsFunctions.GetQuote(pdtToDate, False))
        If psDeptIDs <> "" Then sSql.Append(" AND CM.DeptID IN (").Append(InListValues(psDeptIDs)).Append(") ")
        If piIsReply <> -1 Then sSql.Append(" AND MsgQry.IsReply = ").Append(piIsReply).Append(" ")
        If psTehsilCode <> "" Then sSql.Append(" AND MsgQryLAQ.TehsilCode IN (").Append(InListValues(psTehsilCode)).Append(") ")
        If psHouseNo <> "" Then sSql.Append(" AND MsgQryLAQ.HouseNo IN (").Append(InListValues(psHouseNo)).Append(") ")
        If psSessionType <> "" Then sSql.Append(" AND MsgQryLAQ.SessionType IN (").Append(InListValues(psSessionType)).Append(") ")
        If psLAQYear <> "" Then sSql.Append(" AND MsgQryLAQ.LAQYear IN (").Append(InListValues(psLAQYear)).Append(") ")
        If psOriginatorState <> "" Then sSql.Append(" AND MF.OriginatorState IN (").Append(InListValues(psOriginatorState)).Append(") ")
        If psResponderState <> "" Then sSql.Append(" AND MF.ResponderState IN (").Append(InListValues(psResponderState)).Append(") ")
        'Inward Date
        If pdtInwardDateFrom <> #1/1/1900# Then sSql.Append(" AND MF.InwardDate >= ").Append(clsFunctions.GetQuote(pdtInwardDateFrom, False))
        If pdtInwardDateTo <> #1/1/1900# Then sSql.Append(" AND MF.InwardDate <= ").Append(clsFunctions.GetQuote(pdtInwardDateTo, False))
        'Outward Date
        If pdtOutwardDateFrom <> #1/1/1900# Then sSql.Append(" AND MF.OutwardDate >= ").Append(clsFunctions.GetQuote(pdtOutwardDateFrom, False))
        If pdtOutwardDateTo <> #1/1/1900# Then sSql.Append(" AND MF.OutwardDate <= ").Append(clsFunctions.GetQuote(pdtOutwardDateTo, False))

        ' The sort text is appended as given, after all filters. DESC is added only when a sort
        ' column is supplied and pbSortAscending is False; with no psSortBy, row order is left to
        ' the database.
        If psSortBy <> "" Then
            sSql.Append(" Order By ").Append(psSortBy)
            If pbSortAscending = False Then sSql.Append(" DESC ")
        End If

        Return RALNETEC.DataAccess.clsDataAccessFunctions.GetData(sSql.ToString, "", Nothing, "DataSource").Tables(0)

    End Function

    ''' <summary>
    ''' Shared, so no instance is needed. It matches LetterNo exactly after quoting it with
    ''' GetQuote, and it returns whatever GetValue yields, converted to Integer on return.
    ''' </summary>
    Public Shared Function GetThreadIdByLetterNo(ByVal psLetterNo As String) As Integer
        Dim sSQL As String
        sSQL = "SELECT ThreadId FROM Message Msg INNER JOIN Message$Query_LAQDetails MQL ON Msg.MsgId = MQL.LAQQryId WHERE LetterNo = " & clsFunctions.GetQuote(psLetterNo, False)
        Return clsDataAccessFunctions.GetValue(sSQL, "DataSource")
    End Function

#End Region

#Region " Public Properties "

    '*-----------------------------------------------------------------------------------------------------------*
    '* Property Name         :   IniSql
    '* Description           :   Initial SQL String
    '* Arguments             :   None
    '* Return Value          :   None
    '* Modification History  :
    '*-----------------------------------------------------------------------------------------------------------*
    '* Date          Reason 
    '*-----------------------------------------------------------------------------------------------------------*
    '* 10-Feb-2004   Created
    '*-----------------------------------------------------------------------------------------------------------*
    Private ReadOnly Property IniSql() As String
        Get
            ' Holds the column list only, with no FROM clause. Every column that IniLAQ reads must
            ' appear here, including OriginatorActive and MessageBody, which GetMessageLAQ does
            ' not select. A field added to IniLAQ but not here stays at its default, because On
            ' Error Resume Next skips the missing-column error.
            Return "SELECT Msg.MsgClsId, Msg.MsgSubClsId, Msg.MsgTypId, Msg.MsgSubTypId ," & _
            "MsgQryLAQ.LAQQryId, MsgQryLAQ.LAQNo, MsgQryLAQ.TehsilCode, MsgQryLAQ.HouseNo, MsgQryLAQ.SessionType, " & _
            "MsgQryLAQ.LAQYear, MsgQryLAQ.LetterNo, MsgQryLAQ.Section_Desk, MsgQryLAQ.QueryDate, " & _
            "MsgQryLAQ.SourceMemberName,MsgQryLAQ.ConstituencyNames,MsgQryLAQ.TargetConstituency,MsgQryLAQ.SentToPWDBy,MsgQry.IsReply, " & _
            "Msg.ThreadId, Msg.Subject, Msg.State, Msg.AlarmSent, Msg.Rating,  Msg.CategoryId, Msg.MsgSrcClsId, Msg.MsgSrcId, " & _
            " Msg.PrevMsgId, Msg.MsgMedium,  Msg.MsgPriority, Msg.MsgCreateDt,  Msg.Resolved, Msg.OriginatorActive,  Msg.MessageBody "
        End Get
    End Property

    Public Property LAQNo() As String
        Get
            Return msLAQNo
        End Get
        Set(ByVal Value As String)
            msLAQNo = Value
        End Set
    End Property

    Public Property TehsilCode() As Integer
        Get
            Return miTehsilCode
        End Get
        Set(ByVal Value As Integer)
            miTehsilCode = Value
        End Set
    End Property
    Public Property HouseNo() As Integer
        Get
            Return miHouseNo
        End Get
        Set(ByVal Value As Integer)
            miHouseNo = Value
        End Set
    End Property
    Public Property SessionType() As Byte
        Get
            Return mbtSessionType
        End Get
        Set(ByVal Value As Byte)
            mbtSessionType = Value
        End Set
    End Property
    Public Property LAQYear() As Integer
        Get
            Return miLAQYear
        End Get
        Set(ByVal Value As Integer)
            miLAQYear = Value
        End Set
    End Property

    Public Property LetterNo() As String
        Get
            Return msLetterNo
        End Get
        Set(ByVal Value As String)
            msLetterNo = Value
        End Set
    End Property

    Public Property Section_Desk() As String
        Get
            Return msSection_Desk
        End Get
        Set(ByVal Value As String)
            msSection_Desk = Value
        End Set
    End Property

    Public Property QueryDate() As Date
        Get
            Return mdtQueryDate
        End Get
        Set(ByVal Value As Date)
            mdtQueryDate = Value
        End Set
    End Property

    ''' <summary>
    ''' This property maps to the column SourceMemberName, singular, in every statement in this
    ''' class.
    ''' </summary>
    Public Property SourceMemberNames() As String
        Get
            Return msSourceMemberNames
        End Get
        Set(ByVal Value As String)
            msSourceMemberNames = Value
        End Set
    End Property

    Public Property ConstituencyNames() As String
        Get
            Return msConstituencyNames
        End Get
        Set(ByVal Value As String)
            msConstituencyNames = Value
        End Set
    End Property

    Public Property TargetConstituency() As String
        Get
            Return msTargetConstituency
        End Get
        Set(ByVal Value As String)
            msTargetConstituency = Value
        End Set
    End Property

    Public Property SentToPWDBy() As String
        Get
            Return msSentToPWDBy
        End Get
        Set(ByVal Value As String)
            msSentToPWDBy = Value
        End Set
    End Property

#End Region

#Region " Private Sub "
    ''' <summary>
    ''' Copies one joined row into pyLAQ by column name. Under On Error Resume Next, any failing
    ''' assignment is skipped and that property keeps its previous value, while the remaining lines
    ''' still run. Examples are a NULL column going into a String or Integer property, or a value
    ''' too large for its target. As a result, a partly filled object can come back with no error
    ''' raised.
    ''' </summary>
    Private Sub IniLAQ(ByVal pyLAQ As VMsgQueryLAQ, ByVal pyDRow As DataRow)
        On Error Resume Next
        ' These four values come from the stored message and replace the 6, 1, 0, 0 that the
        ' constructor gave the new object.
        pyLAQ.ClassID = pyDRow.Item("MsgClsId")
        pyLAQ.SubClassID = pyDRow.Item("MsgSubClsId")
        pyLAQ.TypeID = pyDRow.Item("MsgTypId")
        pyLAQ.SubTypeID = pyDRow.Item("MsgSubTypId")

        pyLAQ.LeafID = pyDRow.Item("LAQQryId")
        ' IsReply comes from the MsgQry alias, so the query that produced the row must include the
        ' Message$Query join.
        pyLAQ.IsReply = pyDRow.Item("IsReply")
        pyLAQ.LAQNo = pyDRow.Item("LAQNo")
        pyLAQ.TehsilCode = pyDRow.Item("TehsilCode")
        pyLAQ.HouseNo = pyDRow.Item("HouseNo")
        pyLAQ.SessionType = pyDRow.Item("SessionType")
        pyLAQ.LAQYear = pyDRow.Item("LAQYear")
        pyLAQ.LetterNo = pyDRow.Item("LetterNo")
        pyLAQ.Section_Desk = pyDRow.Item("Section_Desk")
        pyLAQ.QueryDate = pyDRow.Item("QueryDate")
        pyLAQ.SourceMemberNames = pyDRow.Item("SourceMemberName")
        pyLAQ.ConstituencyNames = pyDRow.Item("ConstituencyNames")
        pyLAQ.TargetConstituency = pyDRow.Item("TargetConstituency")
        pyLAQ.SentToPWDBy = pyDRow.Item("SentToPWDBy")

        pyLAQ.Subject = pyDRow.Item("Subject")
        pyLAQ.State = pyDRow.Item("State")
        pyLAQ.Rating = pyDRow.Item("Rating")
        pyLAQ.MessageMedium = CType(pyDRow.Item("MsgMedium"), clsMsgCommon.Message_Mediums)
        pyLAQ.Priority = pyDRow.Item("MsgPriority")
        pyLAQ.CreationDate = pyDRow.Item("MsgCreateDt")
        pyLAQ.Resolved = pyDRow.Item("Resolved")
        pyLAQ.OriginatorActive = pyDRow.Item("OriginatorActive")

        'Alarm
        pyLAQ.AlarmSent = pyDRow.Item("AlarmSent")
        'Message Body
        pyLAQ.MsgBody = pyDRow.Item("MessageBody")
        'Category Id
        pyLAQ.CategoryId = pyDRow.Item("CategoryId")

    End Sub

    ''' <summary>
    ''' Checks a comma-separated list and returns it unchanged. First, each quoted literal (with ''
    ''' as an escaped quote) is replaced by 0, so commas inside quotes do not split it. Then every
    ''' piece must parse as an invariant-culture decimal, or ArgumentException is thrown. For
    ''' example, "1,'a,b',3" becomes "1,0,3", passes, and is returned as "1,'a,b',3"; "1,,2" fails
    ''' on its empty piece.
    ''' </summary>
    Private Shared Function InListValues(ByVal psList As String) As String
        Dim sLiteralsReplaced As String = System.Text.RegularExpressions.Regex.Replace(psList, "'(?:[^']|'')*'", "0")
        Dim dNumber As Decimal
        For Each sItem As String In sLiteralsReplaced.Split(","c)
            ' NumberStyles.Float accepts surrounding spaces, a leading sign, a decimal point and
            ' an exponent, so " 1, -2.5" passes. "1,000" is split into the two items 1 and 000,
            ' and both pass.
            If Not Decimal.TryParse(sItem, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, dNumber) Then
                Throw New ArgumentException("Invalid list of values.")
            End If
        Next
        ' The original text is returned, not the replaced copy, so quoted literals reach the SQL
        ' exactly as the caller wrote them.
        Return psList
    End Function
#End Region

End Class
