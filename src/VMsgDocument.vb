Option Strict Off
Option Explicit On 
Imports RALNETEC.DataAccess
Imports RALNETEC.Verification
Imports CSEnumGeneral
Imports CSAdministration
Imports CSCommonClassGeneral
Imports System.text

''' <summary>
''' Stores a document-type message as two rows, a Message row and a Message$Document row under the
''' same id, and offers shared query helpers that build SQL text for document lists, searches, flow
''' lookups and attachments. Create, Update and Delete each run the base Message step first, then
''' the matching ...WithNoTransaction statement on Message$Document, then commit or roll back
''' through clsMsgCommon according to mbIsTransactionOn. Loading works the other way:
''' GetDocumentById selects the joined row using IniSql, and IniDocument copies the document columns
''' before passing the row to the base Init_Msg. The shared searches add each optional filter only
''' when its parameter differs from its default, such as -1, an empty string, #1/1/1900# or "ALL",
''' and pass free text through EscapeSqlText before putting it inside quotes.
''' </summary>
Public Class VMsgDocument
    Inherits Message
    Implements IDisposable


    '' Declare Binding Property
    ''************************************
    '' Documents Properties
    ''***********************************
    Private mlDocID As Long
    ''' <summary>
    ''' Remarks text. It is the only document field that goes through clsFunctions.GetQuote on
    ''' insert and update. The numeric fields below are concatenated into the SQL unquoted.
    ''' </summary>
    Private msRemarks As String
    ''' <summary>
    ''' The check-out flag and the id of its holder, stored as plain integers. In this class they
    ''' change only through the property setters, which IniDocument also uses on load, and they are
    ''' written exactly as held on the next insert or update.
    ''' </summary>
    Private miIsCheckedOut As Integer
    Private miCheckedOutById As Integer
    ''' <summary>
    ''' Sequence counters saved to the CurrentSequence and FlowSequence columns. This class stores
    ''' and loads them but never advances them itself.
    ''' </summary>
    Private mlCurrentSequence As Long
    Private mlFlowSequence As Long

    ''************************************
    '' Documents Methods
    ''***********************************
    Public VErr As CoServer.VError

    ''' <summary>
    ''' Shared SELECT column list for loading one document. The caller appends the FROM and WHERE
    ''' parts. IniDocument reads the resulting row by column name and hands the same row to
    ''' Init_Msg, so renaming or dropping a column here affects loading. Isnull turns a missing
    ''' MsgSrcPostId into 0, so that column never arrives as NULL.
    ''' </summary>
    Private ReadOnly Property IniSql() As String
        Get
            Return "SELECT  Msg.MsgClsId, Msg.MsgSubClsId, Msg.MsgTypId, Msg.MsgSubTypId " & _
                    ",MsgDocument.DocId, " & _
                    " MsgDocument.IsCheckedOut, MsgDocument.CheckedOutById, MsgDocument.Remarks, MsgDocument.CurrentSequence, MsgDocument.FlowSequence," & _
                    " Msg.ThreadId, Msg.Subject, Msg.State, " & _
                    "Msg.AlarmSent, Msg.Rating, " & _
                    " Msg.CategoryId, Msg.MsgSrcClsId, Msg.MsgSrcId, " & _
                    "Isnull(Msg.MsgSrcPostId,0) as MsgSrcPostId ," & _
                    " Msg.PrevMsgId, Msg.MsgMedium, " & _
                    " Msg.MsgPriority, Msg.MsgCreateDt, " & _
                    " Msg.Resolved, Msg.OriginatorActive, " & _
                    " Msg.MessageBody, Msg.LastAttachOrder, Msg.StartDate, Msg.LastModified, Msg.BillStatus," & _
                    " Msg.StateChngeByPostId, Msg.MessageMode, Msg.MessageNo, Msg.Validity, Msg.BillDate, Msg.BillNo, Msg.TransactionArea, " & _
                    "Msg.StatusDate , Msg.DraftState, Msg.IsIntegrated, Msg.OfficeId, Msg.POfficeId, Msg.SubmittedON "
        End Get
    End Property

    Public Property CurrentSequence() As Long
        Get
            Return mlCurrentSequence
        End Get
        Set(ByVal Value As Long)
            mlCurrentSequence = Value
        End Set
    End Property

    Public Property FlowSequence() As Long
        Get
            Return mlFlowSequence
        End Get
        Set(ByVal Value As Long)
            mlFlowSequence = Value
        End Set
    End Property
    ''' <summary>
    ''' DocID is filled when a row is loaded. The insert, update and delete statements key on LeafID
    ''' instead, so setting DocID alone does not change which row they touch.
    ''' </summary>
    Public Property DocID() As Long
        Get
            Return mlDocID
        End Get
        Set(ByVal Value As Long)
            mlDocID = Value
        End Set
    End Property

    Public Property Remarks() As String
        Get
            Return msRemarks
        End Get
        Set(ByVal Value As String)
            msRemarks = Value
        End Set
    End Property

    Public Property IsCheckedOut() As Integer
        Get
            Return miIsCheckedOut
        End Get
        Set(ByVal Value As Integer)
            miIsCheckedOut = Value
        End Set
    End Property

    Public Property CheckedOutById() As Integer
        Get
            Return miCheckedOutById
        End Get
        Set(ByVal Value As Integer)
            miCheckedOutById = Value
        End Set
    End Property

    ''' <summary>
    ''' Sets the message classification for a plain document. CreateDocumentByType can later replace
    ''' the type and subtype.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ' Class 6 and subclass 1 are the values the shared queries below filter on (MsgClsId = 6
        ' AND MsgSubClsId = 1). A message created with them is therefore visible to those
        ' searches.
        ClassID = 6
        SubClassID = 1
        TypeID = clsMsgCommon.MsgType.Document
        SubTypeID = 0

    End Sub

    ''' <summary>
    ''' Only suppresses finalization. The method releases nothing itself.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Creates the base Message row and then the Message$Document row, and commits through
    ''' clsMsgCommon afterwards. The caller's type and subtype replace the constructor defaults, so
    ''' they are already set when CreateMessage runs. Failures are not rethrown: the method logs
    ''' them, calls rollback and leaves error code 1 in VErr. Callers must test VErr after the call.
    ''' </summary>
    Public Sub CreateDocumentByType(ByVal pbtType As Byte, ByVal pbtSubType As Byte)
        TypeID = pbtType
        SubTypeID = pbtSubType

        Try

            ' Runs before the document insert. CreateWithNoTransaction uses LeafID as DocId, and
            ' reads later join Message$Document to Message on DocId = MsgId.
            CreateMessage()
            CreateWithNoTransaction()
            ' The commit comes after both inserts. An exception from either insert skips it and
            ' jumps to the rollback below.
            clsMsgCommon.CommitTransaction(mbIsTransactionOn)

        Catch ex As Exception
            ' Records the message and the stack trace. The exception is not passed on.
            ErrorLog(Today(), "Message", "VMsgDocument", "Create Document", ex.Message & "  : " & ex.StackTrace)
            clsMsgCommon.RollBackTransaction(mbIsTransactionOn)

            ' A new VError with code 1 is the only failure signal the caller gets, because the
            ' method then returns normally.
            VErr = New CoServer.VError
            VErr.SetErrorMsg(1, GetErrorMessage(1))
            Exit Sub
        Finally

        End Try
    End Sub
    ''' <summary>
    ''' Inserts only the document row and neither commits nor rolls back, so the caller must end the
    ''' transaction. Example: LeafID 42 with no check-out and sequences 1 and 3 gives VALUES(42,
    ''' &lt;quoted Remarks&gt;, 0, 0, 1, 3 ).
    ''' </summary>
    Protected Sub CreateWithNoTransaction()
        Dim lsSql As String
        lsSql = "" & _
            "INSERT INTO Message$Document(DocId, Remarks, IsCheckedOut, CheckedOutById " & _
            ",CurrentSequence, FlowSequence ) VALUES(" & _
                    LeafID & ", " & _
                    clsFunctions.GetQuote(Remarks, False) & ", " & _
                    IsCheckedOut & ", " & _
                    CheckedOutById & ", " & _
                    CurrentSequence & ", " & _
                    FlowSequence & _
                    " )"

        clsDataAccessFunctions.AddData(lsSql, "Message$Document", "DataSource")
    End Sub
    ''' <summary>
    ''' Rewrites every document column of the row whose DocID equals LeafID. It does not commit, so
    ''' the caller ends the transaction. The SET list is built with a comma after every assignment
    ''' and then trimmed and cut to the right shape.
    ''' </summary>
    Protected Sub UpdateWithNoTransaction()
        Dim lsSql As String
        lsSql = "UPDATE Message$Document SET "
        lsSql = lsSql & _
                " Remarks = " & clsFunctions.GetQuote(Remarks, False) & ", " & _
                " IsCheckedOut = " & IsCheckedOut & ", " & _
                " CheckedOutById = " & CheckedOutById & ", " & _
                " CurrentSequence = " & CurrentSequence & ", " & _
                " FlowSequence = " & FlowSequence & ", "

        ' Example: '... FlowSequence = 3, ' trims to '... FlowSequence = 3,'. The last comma is
        ' then removed and ' Where DocID = 42' is appended. The list built above always ends in a
        ' comma, so the If body always runs. Text without a trailing comma would send no UPDATE at
        ' all.
        lsSql = Trim(lsSql)
        If Right(lsSql, 1) = "," Then
            lsSql = Left(lsSql, Len(lsSql) - 1)
            lsSql = lsSql & " Where DocID = " & LeafID & vbCrLf
            clsDataAccessFunctions.UpdateData(lsSql, "DataSource")
        End If
    End Sub
    ''' <summary>
    ''' Saves the base Message, then the document row, then commits. Error handling matches
    ''' CreateDocumentByType: log, roll back, set VErr to code 1, and do not rethrow.
    ''' </summary>
    Public Overrides Sub Update()
        Try
            ' An exception from the base update skips both the document update and the commit and
            ' goes straight to the rollback call.
            MyBase.Update()

            UpdateWithNoTransaction()
            clsMsgCommon.CommitTransaction(mbIsTransactionOn)

        Catch ex As Exception
            ' Only ex.Message is logged here. CreateDocumentByType also records the stack trace.
            ErrorLog(Today(), "CsMsgFlow", "VMsgDocument", "Update", ex.Message)
            clsMsgCommon.RollBackTransaction(mbIsTransactionOn)

            VErr = New CoServer.VError
            VErr.SetErrorMsg(1, GetErrorMessage(1))
            Exit Sub
        Finally

        End Try
    End Sub
    ''' <summary>
    ''' Deletes the document row keyed by LeafID and leaves the transaction open for the caller to
    ''' end.
    ''' </summary>
    Protected Sub DeleteWithNoTransaction()
        Dim lsSql As String
        lsSql = "DELETE FROM Message$Document WHERE DocId=" & LeafID & vbCrLf
        clsDataAccessFunctions.DeleteData(lsSql, "DataSource")
    End Sub
    ''' <summary>
    ''' Removes the base Message first, then the document row, then commits. A failure at either
    ''' step runs the rollback call and leaves error code 1 in VErr without rethrowing.
    ''' </summary>
    Public Overrides Sub Delete()
        Try
            MyBase.Delete()

            DeleteWithNoTransaction()
            clsMsgCommon.CommitTransaction(mbIsTransactionOn)

        Catch ex As Exception
            ErrorLog(Today(), "CsMsgFlow", "VMsgDocument", "Delete", ex.Message)
            clsMsgCommon.RollBackTransaction(mbIsTransactionOn)

            VErr = New CoServer.VError
            VErr.SetErrorMsg(1, GetErrorMessage(1))
            Exit Sub
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Loads this instance in place from the joined Message and Message$Document row. Returns Me,
    ''' or Nothing when no row matches; after a miss the instance keeps its earlier values. piIdType
    ''' 0 looks up by DocId and any other value by MsgNumber, so GetDocumentById(15, 1) appends '
    ''' WHERE MsgNumber=15'. Only the first returned row is used.
    ''' </summary>
    Public Function GetDocumentById(ByVal piLeafId As Integer, Optional ByVal piIdType As Integer = 0) As VMsgDocument
        Dim lsSql As String
        Dim pyDTable As New DataTable

        ' With the INNER JOIN, a document row without a matching Message row, or the reverse, is
        ' not found.
        lsSql = IniSql & " FROM Message$Document MsgDocument " & _
            "INNER JOIN Message Msg ON MsgDocument.DocId = Msg.MsgId "
        ' IIf builds both candidate strings before choosing. Both are plain concatenations, so
        ' building both has no side effect.
        lsSql = lsSql & IIf(piIdType = 0, " WHERE DocId = " & piLeafId, " WHERE MsgNumber=" & piLeafId)
        pyDTable = clsDataAccessFunctions.GetData(lsSql, "", Nothing, "DataSource").Tables(0)

        With pyDTable
            If .Rows.Count <> 0 Then
                ' Passing Me fills the calling instance, and that same object is returned.
                IniDocument(Me, pyDTable.Rows(0))
                GetDocumentById = Me
            Else
                GetDocumentById = Nothing
            End If
        End With
    End Function

    ''' <summary>
    ''' Copies the document columns from the row, then has the base class fill the Message fields
    ''' from the same row and run GetRowForHistory on the document. DocID and LeafID both come from
    ''' the DocID column, so the key used by the insert, update and delete statements matches the
    ''' loaded document. The values are converted by late binding, so a NULL in any of these columns
    ''' fails the assignment.
    ''' </summary>
    Private Sub IniDocument(ByVal Document As VMsgDocument, _
                         ByVal pyDRow As DataRow)
        Document.DocID = pyDRow("DocID")
        Document.LeafID = pyDRow("DocID")
        Document.Remarks = pyDRow("Remarks")
        Document.IsCheckedOut = pyDRow("IsCheckedOut")
        Document.CheckedOutById = pyDRow("CheckedOutById")
        Document.CurrentSequence = pyDRow("CurrentSequence")
        Document.FlowSequence = pyDRow("FlowSequence")
        'Ini Message Object

        Init_Msg(pyDRow)
        ' Runs after Init_Msg, so whatever it reads from Document already includes the Message
        ' fields.
        GetRowForHistory(Document)

    End Sub
    ''' <summary>
    ''' Lists document messages (class 6, subclass 1) with their proposal, the person the latest
    ''' flow went to and that person's designation, as distinct rows. mdSearchwithFirstWord switches
    ''' the architect, applicant and BCPNO/TempNo filters from contains-matching to starts-with
    ''' matching; the other text filters are starts-with in both modes. Text filters upper-case both
    ''' sides, so case does not matter. psState and msWardId go inside IN (...) unchanged, so
    ''' callers pass ready-made comma-separated lists.
    ''' </summary>
    Public Shared Function GetMessageDocumentDetail(Optional ByVal piMsgTypId As Integer = -1, _
                           Optional ByVal piMsgSubTypId As Integer = -1, _
                           Optional ByVal psSortBy As String = " ProposalInwardDate ", _
                           Optional ByVal pbSortAscending As Boolean = False, _
                           Optional ByVal psState As String = "", _
                           Optional ByVal psCTSNOLike As String = "", Optional ByVal psPlotNo As String = "", _
                           Optional ByVal psFinalPlotNo As String = "", Optional ByVal psHissaNo As String = "", _
                           Optional ByVal psTikaNo As String = "", Optional ByVal psGutNo As String = "", Optional ByVal psLocationName As String = "", Optional ByVal psArchitectName As String = "", _
                           Optional ByVal psApplicantName As String = "", Optional ByVal isLocationCheck As Boolean = True, Optional ByVal psBCPNO As String = "", Optional ByVal mdSearchwithFirstWord As Boolean = False, Optional ByVal msWardId As String = "", _
                           Optional ByVal msCaseTrack As String = "") As DataTable
        Dim lsSql As New System.Text.StringBuilder(350)

        ' The isNull wrappers return '' or 0 instead of NULL for the plot identifiers, proposal id
        ' and plot area. Replace shows the person name with each $ turned into a space.
        lsSql.Append("SELECT DISTINCT  Msg.MsgId,PROP.BCPNO,PROP.TempNo,isNull(PlotNo,'') as PlotNo,isNull(FinalPlotNo,'') as FinalPlotNo, ").Append _
        ("isNull(HissaNo,'') as HissaNo,isNull(CTSNo,'') as CTSNo,isNull(TikaNo,'') as TikaNo,isNull(GutNo,'') as GutNo,Msg.ThreadId,Msg.Subject, Msg.State,Msg.AlarmSent,Msg.Rating,").Append _
                 ("Msg.CategoryId,Msg.MsgMedium, Msg.MsgPriority,PROP.CaseType, Prop.OwnerFName,").Append _
         ("PROP.InwardDate as ProposalInwardDate,PROP.CaseTrack,Prop.RevNo,isNull(PROP.ProposalID,0) as ProposalID,").Append _
         ("isNull(PROP.PlotArea,0) as PlotArea, Prop.CURRENTSTAGEID,").Append _
         ("PROP.ArchitectTypeName as ArchitectTypeName, PROP.ApplicantName as ApplicantName, ").Append _
         ("Replace(P.Name,'$',' ') as OfficerName,Dsg.DesignationName,MFT.SentDate, Msg.StatusDate, Msg.SubmittedON ")
        ' The location column and its join are added together. With isLocationCheck False both are
        ' left out, and the psLocationName filter is skipped too, because RL would not exist.
        If isLocationCheck Then lsSql.Append(" , RL.LOCATIONNAME ")


        ' The proposals table is read from the database named by GetDatabaseName("TCDataSource"),
        ' qualified with DBUser, so this query spans two databases.
        lsSql.Append(" FROM MESSAGE MSG INNER JOIN ").Append(GetDatabaseName("TCDataSource")).Append(".").Append(DBUser) _
        .Append(" BPPMC_TemplateProposals PROP ON Msg.MsgID = PROP.DocId ") _
        .Append("INNER JOIN Message_Flow_Target MFT on MSG.MSGID=MFT.MSGID ") _
        .Append("INNER JOIN Person P on P.PersonID=MFT.TargetID ") _
        .Append("INNER JOIN Designation Dsg On Dsg.DesignationID=P.DesignID ")


        ' An INNER JOIN. With isLocationCheck on, proposals whose AREACODE has no Record$Location
        ' row drop out of the list.
        If isLocationCheck Then lsSql.Append(" INNER JOIN RECORD$LOCATION RL ON RL.LOCATIONID = PROP.AREACODE ")

        ' The subquery keeps, for each message, only the flow target row with the highest FlowID,
        ' so the officer and designation columns describe the latest hand-off. Example: flows 10,
        ' 14 and 19 for one message yield only the row from flow 19.
        lsSql.Append("WHERE MFT.FLOWID IN ( select Top 1 (FlowID) From Message_Flow_Target MT Where MT.MSGID=msg.MSGID Order By FlowID DESC) ").Append("And MsgClsId = 6 AND MsgSubClsId = 1 ")

        If mdSearchwithFirstWord = False Then
            If piMsgTypId <> -1 Then lsSql.Append(" AND Msg.MsgTypId = ").Append(piMsgTypId)
            If piMsgSubTypId <> -1 Then lsSql.Append(" AND Msg.MsgSubTypId = ").Append(piMsgSubTypId)
            If psState <> "" Then lsSql.Append(" AND Msg.State IN (").Append(psState).Append(") ")

            ' Example: psCTSNOLike ' ab ' becomes AND UPPER(PROP.CTSNO) Like 'AB%', which matches
            ' values beginning with ab in any case.
            If psCTSNOLike.Trim <> "" Then lsSql.Append(" AND UPPER(PROP.CTSNO) Like '" & EscapeSqlText(psCTSNOLike.Trim.ToUpper) & "%'")
            If psPlotNo.Trim <> "" Then lsSql.Append(" AND UPPER(PROP.PlotNo) Like '" & EscapeSqlText(psPlotNo.Trim.ToUpper) & "%'")
            If psFinalPlotNo.Trim <> "" Then lsSql.Append(" AND UPPER(PROP.FinalPlotNo) Like '" & EscapeSqlText(psFinalPlotNo.Trim.ToUpper) & "%'")
            If psHissaNo.Trim <> "" Then lsSql.Append(" AND UPPER(PROP.HissaNo) Like '" & EscapeSqlText(psHissaNo.Trim.ToUpper) & "%'")
            If psTikaNo.Trim <> "" Then lsSql.Append(" AND UPPER(PROP.TikaNo) Like '" & EscapeSqlText(psTikaNo.Trim.ToUpper) & "%'")
            If psGutNo.Trim <> "" Then lsSql.Append(" AND UPPER(PROP.GutNo) Like '" & EscapeSqlText(psGutNo.Trim.ToUpper) & "%'")

            ' Contains-matching in this branch: ' abc ' becomes Like '%ABC%'.
            If psArchitectName.Trim <> "" Then lsSql.Append(" AND UPPER(PROP.ArchitectTypeName) Like '%" & EscapeSqlText(psArchitectName.Trim.ToUpper) & "%'")
            If psApplicantName.Trim <> "" Then lsSql.Append(" AND UPPER(PROP.ApplicantName) Like '%" & EscapeSqlText(psApplicantName.Trim.ToUpper) & "%'")
            If isLocationCheck Then If psLocationName.Trim <> "" Then lsSql.Append(" AND UPPER(RL.LOCATIONNAME) Like '" & EscapeSqlText(psLocationName.Trim.ToUpper) & "%'")
            ' BCPNO and TempNo are compared without UPPER, so their case handling follows the
            ' database collation. The same trimmed text is tried against both columns, and a match
            ' in either keeps the row.
            If psBCPNO <> "" Then lsSql.Append(" AND ( PROP.BCPNO Like '%" & EscapeSqlText(psBCPNO.Trim) & "%' OR  PROP.TEMPNO Like '%" & EscapeSqlText(psBCPNO.Trim) & "%') ")
            If Trim(msWardId) <> "" Then lsSql.Append(" AND PROP.AreaCode IN (").Append(msWardId).Append(") ")
            ' CaseTrack is bound as the single parameter @CaseTrack, so IN (@CaseTrack) matches
            ' one exact value. A comma-separated string is compared as a single value and is not
            ' split.
            If Trim(msCaseTrack) <> "" Then lsSql.Append(" AND PROP.CaseTrack IN (@CaseTrack) ")
        ElseIf mdSearchwithFirstWord = True Then
            ' Starts-with mode. It is the same as the branch above except that the architect,
            ' applicant and BCPNO/TempNo patterns lose their leading %.
            If piMsgTypId <> -1 Then lsSql.Append(" AND Msg.MsgTypId = ").Append(piMsgTypId)
            If piMsgSubTypId <> -1 Then lsSql.Append(" AND Msg.MsgSubTypId = ").Append(piMsgSubTypId)
            If psState <> "" Then lsSql.Append(" AND Msg.State IN (").Append(psState).Append(") ")

            If psCTSNOLike.Trim <> "" Then lsSql.Append(" AND UPPER(PROP.CTSNO) Like '" & EscapeSqlText(psCTSNOLike.Trim.ToUpper) & "%'")
            If psPlotNo.Trim <> "" Then lsSql.Append(" AND UPPER(PROP.PlotNo) Like '" & EscapeSqlText(psPlotNo.Trim.ToUpper) & "%'")
            If psFinalPlotNo.Trim <> "" Then lsSql.Append(" AND UPPER(PROP.FinalPlotNo) Like '" & EscapeSqlText(psFinalPlotNo.Trim.ToUpper) & "%'")
            If psHissaNo.Trim <> "" Then lsSql.Append(" AND UPPER(PROP.HissaNo) Like '" & EscapeSqlText(psHissaNo.Trim.ToUpper) & "%'")
            If psTikaNo.Trim <> "" Then lsSql.Append(" AND UPPER(PROP.TikaNo) Like '" & EscapeSqlText(psTikaNo.Trim.ToUpper) & "%'")
            If psGutNo.Trim <> "" Then lsSql.Append(" AND UPPER(PROP.GutNo) Like '" & EscapeSqlText(psGutNo.Trim.ToUpper) & "%'")

            If psArchitectName.Trim <> "" Then lsSql.Append(" AND UPPER(PROP.ArchitectTypeName) Like '" & EscapeSqlText(psArchitectName.Trim.ToUpper) & "%'")
            If psApplicantName.Trim <> "" Then lsSql.Append(" AND UPPER(PROP.ApplicantName) Like '" & EscapeSqlText(psApplicantName.Trim.ToUpper) & "%'")
            If isLocationCheck Then If psLocationName.Trim <> "" Then lsSql.Append(" AND UPPER(RL.LOCATIONNAME) Like '" & EscapeSqlText(psLocationName.Trim.ToUpper) & "%'")
            If psBCPNO <> "" Then lsSql.Append(" AND ( PROP.BCPNO Like '" & EscapeSqlText(psBCPNO.Trim) & "%' OR  PROP.TEMPNO Like '" & EscapeSqlText(psBCPNO.Trim) & "%') ")
            If Trim(msWardId) <> "" Then lsSql.Append(" AND PROP.AreaCode IN (").Append(msWardId).Append(") ")
            If Trim(msCaseTrack) <> "" Then lsSql.Append(" AND PROP.CaseTrack IN (@CaseTrack) ")
        End If

        ' psSortBy is appended as given, so it can name any selected alias, such as the default
        ' ProposalInwardDate. An empty string leaves the order to the database. Descending is the
        ' default unless pbSortAscending is True.
        If psSortBy <> "" Then
            lsSql.Append(" Order By ").Append(psSortBy)
            If pbSortAscending = False Then lsSql.Append(" DESC ")
        End If

        ' The CaseTrack parameter is always supplied, even when the SQL contains no @CaseTrack
        ' placeholder.
        Return clsDataAccessFunctions.GetData(lsSql.ToString, "", New Dictionary(Of String, Object) From {{"CaseTrack", msCaseTrack}}, "DataSource").Tables(0)

    End Function
    ''' <summary>
    ''' Lists document messages with their proposal, source person and location, optionally narrowed
    ''' by message source class and id. Proposals and locations are LEFT joined, but ProposalID &gt;
    ''' 0 in the WHERE removes any message without a proposal row, because a NULL ProposalID fails
    ''' that comparison. psState goes inside IN (...) unchanged.
    ''' </summary>
    Public Shared Function GetMessageDocumentByArchitect(Optional ByVal piMsgTypId As Integer = -1, _
                              Optional ByVal piMsgSubTypId As Integer = -1, _
                              Optional ByVal plSrcId As Integer = -1, _
                              Optional ByVal piSrcClsId As Integer = -1, _
                              Optional ByVal psState As String = "", _
                              Optional ByVal psBCPNOLike As String = "", Optional ByVal psTEMPNoLike As String = "", _
                              Optional ByVal psSortBy As String = " ProposalInwardDate ", _
                              Optional ByVal pbSortAscending As Boolean = False, Optional ByVal psCaseTrack As String = "") As DataTable

        Dim lsSql As New System.Text.StringBuilder(350)

        lsSql.Append("SELECT Msg.MsgId,Msg.ThreadId, Msg.Subject, Msg.State, Msg.MessageMode, Msg.AlarmSent,Prop.AreaCode ").Append _
                (",Msg.Rating , Msg.CategoryId, Msg.MsgMedium, Msg.MsgPriority ").Append _
                (", Msg.MsgCreateDt, Msg.Resolved, Msg.MsgSrcId, Msg.StatusDate ").Append _
                (", MsgDocument.DocId, MsgDocument.IsCheckedOut, MsgDocument.CheckedOutById ").Append _
                (", MsgDocument.Remarks,isNull(PROP.CURRENTSTAGEID,0) as CURRENTSTAGEID ").Append _
                (",PROP.BCPNO,PROP.CaseType, Prop.OwnerFName,PROP.InwardDate as ProposalInwardDate, PROP.CaseTrack ,PROP.TempNo").Append _
                (",Prop.RevNo , MsgDocument.CurrentSequence, MsgDocument.FlowSequence, isNull(PROP.ProposalID,0) as ProposalID,isNull(PROP.PlotArea,0) as PlotArea").Append _
                (",isNull(Prop.ReservationID,0) as ReservationID,PROP.AutoDCRRunKey,isNull(Msg.StatusReason,0) as StatusReason,ArchitectTypeName as Name,PROP.InwardDate as InwardDate, ").Append _
                (" Prop.Pahpeth, Prop.OwnerAddrress, Prop.PlotNo, Prop.HissaNo, RL.LocationName as LocationName FROM Message Msg ").Append _
                ("INNER JOIN Message$Document MsgDocument ON Msg.MsgId = MsgDocument.DocId ").Append _
                ("LEFT OUTER JOIN OrgPerson__Info OrgP ON Msg.MsgSrcId = OrgP.Id And Msg.MsgSrcClsId = OrgP.ClsId  ")
        'Added for CC Search List
        lsSql.Append("LEFT OUTER JOIN ").Append(GetDatabaseName("TCDataSource")).Append(".").Append(DBUser).Append("BPPMC_TemplateProposals PROP ON Msg.MsgID = PROP.DocId ") _
        .Append("LEFT Outer JOIN Record$Location RL ON RL.LocationId = PROP.AreaCode ") _
        .Append("WHERE MsgClsId = 6 AND MsgSubClsId = 1 And ProposalID > 0 ")
        ' Each numeric filter is skipped at its -1 default. Any other value, including 0, adds an
        ' equality test.
        If piMsgTypId <> -1 Then lsSql.Append(" AND Msg.MsgTypId = ").Append(piMsgTypId)
        If piMsgSubTypId <> -1 Then lsSql.Append(" AND Msg.MsgSubTypId = ").Append(piMsgSubTypId)
        If piSrcClsId <> -1 Then lsSql.Append(" AND Msg.MsgSrcClsId = ").Append(piSrcClsId)
        If plSrcId <> -1 Then lsSql.Append(" AND Msg.MsgSrcId = ").Append(plSrcId)
        If psState <> "" Then lsSql.Append(" AND Msg.State IN (").Append(psState).Append(") ")
        ' psTEMPNoLike is applied only together with psBCPNOLike. A TempNo given alone adds no
        ' filter. Both are prefix matches: BCPNO 'A1' gives Like 'A1%'.
        If psBCPNOLike.Trim <> "" Then
            If psTEMPNoLike.Trim <> "" Then
                lsSql.Append(" AND ( PROP.BCPNO Like '" & EscapeSqlText(psBCPNOLike.Trim) & "%' OR  PROP.TEMPNO Like '" & EscapeSqlText(psTEMPNoLike.Trim) & "%' ) ")
            Else
                lsSql.Append(" AND ( PROP.BCPNO Like '" & EscapeSqlText(psBCPNOLike.Trim) & "%' ) ")
            End If
        End If
        If psCaseTrack <> "" Then
            ' LIKE with no added wildcard, so 'X' matches X alone, subject to collation, unless
            ' the caller includes % or _ in psCaseTrack.
            lsSql.Append(" AND PROP.CaseTrack Like '" & EscapeSqlText(psCaseTrack) & "'")
        End If


        If psSortBy <> "" Then
            lsSql.Append(" Order By ").Append(psSortBy)
            If pbSortAscending = False Then lsSql.Append(" DESC ")
        End If

        Return clsDataAccessFunctions.GetData(lsSql.ToString, "", Nothing, "DataSource").Tables(0)
    End Function
    ''' <summary>
    ''' Broad search over document messages. It returns one row per message, flow and flow target,
    ''' because Message_Flow and Message_Flow_Target are LEFT joined without DISTINCT; a message
    ''' sent to three targets can appear three times. Each optional parameter adds an AND clause
    ''' only when it differs from its default: -1 for numbers, '' for text, #1/1/1900# for dates,
    ''' "ALL" for psCaseTrack, enMessageMode.None for the mode, and 0 or less for piThreadId.
    ''' Filtering on an MF, MT or PROP column drops rows where that outer join found nothing,
    ''' because NULL fails the comparison.
    ''' </summary>
    Public Shared Function GetMessageDocument(Optional ByVal piMsgTypId As Integer = -1, _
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
                                     Optional ByVal psSortBy As String = " ProposalInwardDate ", _
                                     Optional ByVal pbSortAscending As Boolean = False, _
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
                                     Optional ByVal piMsgFlowSrcClsId As Integer = -1, _
                                     Optional ByVal piMsgFlowSrcId As Long = -1, _
                                     Optional ByVal psBCPNOLike As String = "", Optional ByVal psCaseTrack As String = "ALL", _
                                     Optional ByVal psTEMPNoLike As String = "", _
                                     Optional ByVal psTargetPostID As String = "", _
                                     Optional ByVal psCTSNOLike As String = "", _
                                     Optional ByVal psMsgSrcPostIds As String = "", _
                                     Optional ByVal piAreaCode As Integer = -1, _
                                     Optional ByVal piReservationID As Integer = -1, _
                                     Optional ByVal psPlotNo As String = "", _
                                     Optional ByVal psFinalPlotNo As String = "", _
                                     Optional ByVal psHissaNo As String = "", _
                                     Optional ByVal psTikaNo As String = "", _
                                     Optional ByVal psGutNo As String = "", _
                                     Optional ByVal psCaseType As String = "", _
                                     Optional ByVal psAutoDCRRunKey As String = "", _
                                     Optional ByVal psCaseSubType As String = "", _
                                     Optional ByVal pdtProposalInwardFromDate As Date = #1/1/1900#, _
                                     Optional ByVal pdtProposalInwardToDate As Date = #1/1/1900#, _
                                     Optional ByVal pdtLastModifiedFromDate As Date = #1/1/1900#, _
                                     Optional ByVal pdtLastModifiedToDate As Date = #1/1/1900#, _
                                     Optional ByVal pdtStartFromDate As Date = #1/1/1900#, _
                                     Optional ByVal pdtStartToDate As Date = #1/1/1900#, _
                                     Optional ByVal psReservationOprator As String = "=", _
                                     Optional ByVal penMessageMode As enMessageMode = enMessageMode.None, _
                                     Optional ByVal psOwnerFName As String = "", _
                                     Optional ByVal psApprovedBy As String = "", _
                                     Optional ByVal psSector As String = "", _
                                     Optional ByVal psWardId As String = "", _
                                     Optional ByVal psPahPeth As String = "", _
                                     Optional ByVal psDeveloperName As String = "", _
                                     Optional ByVal pdtStatusDateFrom As Date = #1/1/1900#, _
                                     Optional ByVal pdtStatusDateTo As Date = #1/1/1900#, _
                                     Optional ByVal psFastTrackNo As String = "", Optional ByVal piThreadId As Integer = 0 _
                                     ) As DataTable
        Dim lsSql As New System.Text.StringBuilder(350)

        ' CASE replaces an empty-string BCPNO with TempNo, so FileNo still carries a value for
        ' those proposals.
        lsSql.Append("SELECT Msg.MsgId,Msg.ThreadId, Msg.Subject,LastAccessed, Msg.State, Msg.AlarmSent,Prop.AreaCode ").Append( _
                ",Msg.Rating , Msg.CategoryId, Msg.MsgMedium, Msg.MsgPriority, Msg.StatusDate, Msg.SubmittedON ").Append( _
                ", Msg.MsgCreateDt, Msg.StartDate, Msg.LastModified, Msg.Resolved, Msg.MsgSrcId, Msg.StatusReason ").Append( _
                ", MsgDocument.DocId, MsgDocument.IsCheckedOut, MsgDocument.CheckedOutById ").Append( _
                ", MsgDocument.Remarks, Prop.PahLName ").Append( _
                ",OC.CategoryID,OC.CategoryName,OC.CategoryShortName,OC.Description ").Append( _
                ",OC.ParentID,OC2.CategoryName AS ParentCategoryName,OC.OrgID ").Append( _
                ",CM.DeptID,CM.Severity,CM.Nature ").Append( _
                ",MT.TargetClsId,MT.TargetSubClsId,MT.TargetId, MT.ResponderActive, MT.TargetType, MT.SentDate ").Append( _
                ",MF.FlowId, MF.InwardNo, MF.OutwardNo,MF.InwardDate,MF.OutwardDate ").Append( _
                ",MF.FlowOrder,MF.OriginatorState,MF.ResponderState,MF.PrevFlowId ").Append( _
                ",MF.MsgFlowSrcClsId,MF.MsgFlowSrcId, OrgP.Name, MF.FlowStatus  ").Append( _
                ", CASE Prop.BCPNO  WHEN '' THEN Prop.TempNo  ELSE Prop.BCPNO END  AS FileNo, Prop.DeveloperName, Prop.ParentProposalID ").Append( _
                ",PROP.BCPNO,PROP.CaseType, Prop.OwnerFName,PROP.InwardDate as ProposalInwardDate, PROP.CaseTrack ,PROP.TempNo, PROP.FastTrackNo ").Append( _
                ",Prop.RevNo ,PROP.CTSNo as CTSNo, PROP.FinalPlotNo as FinalPlotNo, MsgDocument.CurrentSequence, MsgDocument.FlowSequence," & _
                "isNull(PROP.ProposalID,0) as ProposalID,isNull(PROP.PlotArea,0) as PlotArea").Append( _
                ",isNull(Prop.ReservationID,0) as ReservationID, Prop.AutoDCRRunKey,isnull(Prop.ApplicantName, '') as ApplicantName, Prop.CaseSubType,isnull(Prop.OwnerPeth,'') as OwnerPeth,  ").Append _
                (" Prop.ProposedProject, P.Name as ConsultantName, Prop.CURRENTSTAGEID, Msg.MessageMode, Msg.messagebody, Msg.Phaseid, PROP.AreaCode, Msg.MessageNo, Msg.Validity, Msg.BillDate, Msg.BillNo, Msg.TransactionArea FROM Message Msg ").Append _
                ("INNER JOIN Message$Document MsgDocument ON Msg.MsgId = MsgDocument.DocId ").Append _
                ("LEFT OUTER JOIN CategoryMapping CM ON Msg.CategoryId = CM.CategoryID ").Append _
                ("LEFT OUTER JOIN ObjectCategory OC ON CM.CategoryID = OC.CategoryID ").Append _
                ("LEFT OUTER JOIN ObjectCategory OC2 ON OC.ParentID = OC2.CategoryID ").Append _
                ("LEFT OUTER JOIN Message_Flow MF ON Msg.MsgID = MF.MsgID ").Append( _
                "LEFT OUTER JOIN OrgPerson__Info OrgP ON Msg.MsgSrcId = OrgP.Id And Msg.MsgSrcClsId = OrgP.ClsId  ")
        'Added for CC Search List
        lsSql.Append("LEFT OUTER JOIN ").Append(GetDatabaseName("TCDataSource")).Append(".").Append(DBUser).Append("BPPMC_TemplateProposals PROP ON Msg.MsgID = PROP.DocId ").Append _
        ("LEFT OUTER JOIN Message_Flow_Target MT ON MF.FlowId = MT.FlowId ").Append _
        ("LEFT OUTER JOIN Person P ON P.PersonId = PROP.ArchitectId ") _
        .Append("WHERE MsgClsId = 6 AND MsgSubClsId = 1 ")
        If piMsgTypId <> -1 Then lsSql.Append(" AND Msg.MsgTypId = ").Append(piMsgTypId)
        If piMsgSubTypId <> -1 Then lsSql.Append(" AND Msg.MsgSubTypId = ").Append(piMsgSubTypId)
        If piSrcClsId <> -1 Then lsSql.Append(" AND Msg.MsgSrcClsId = ").Append(piSrcClsId)
        ' ThreadId uses > 0 as its test, so 0 and negative values both mean no thread filter.
        If piThreadId > 0 Then lsSql.Append(" AND Msg.ThreadId = ").Append(piThreadId)
        If plSrcId <> -1 Then lsSql.Append(" AND Msg.MsgSrcId = ").Append(plSrcId)

        If piTargetClsId <> -1 Then lsSql.Append(" AND MT.TargetClsId = ").Append(piTargetClsId)
        If piTargetSubClsId <> -1 Then lsSql.Append(" AND MT.TargetSubClsId = ").Append(piTargetSubClsId)
        If plTargetId <> -1 Then lsSql.Append(" AND MT.TargetId = ").Append(plTargetId)


        If psState <> "" Then lsSql.Append(" AND Msg.State IN (").Append(psState).Append(") ")
        If psOriginatorActive <> "" Then lsSql.Append(" AND Msg.OriginatorActive IN (").Append(psOriginatorActive).Append(") ")
        ' ResponderActive values pass through GetQuoteForIn before entering IN (...). psState and
        ' psOriginatorActive above are inserted as given.
        If psResponderActive <> "" Then lsSql.Append(" AND MT.ResponderActive IN (").Append(GetQuoteForIn(psResponderActive)).Append(") ")

        If piPriority <> -1 Then lsSql.Append(" AND Msg.MsgPriority = ").Append(piPriority)

        If psCategoryID <> "" Then lsSql.Append(" AND Msg.CategoryId IN (").Append(psCategoryID).Append(") ")
        ' A range is applied when either bound is set. GetDateRangeFilteration turns an unset end
        ' into Date.MaxValue, so a lone from-date means from that day on. An unset start stays
        ' 1/1/1900, so a lone to-date means up to the end of that day.
        If pdtFromDate <> #1/1/1900# Or pdtToDate <> #1/1/1900# Then lsSql.Append(GetDateRangeFilteration(pdtFromDate, pdtToDate, "Msg.MsgCreateDt", " AND ", " BETWEEN "))
        If pdtLastModifiedFromDate <> #1/1/1900# Or pdtLastModifiedToDate <> #1/1/1900# Then lsSql.Append(GetDateRangeFilteration(pdtLastModifiedFromDate, pdtLastModifiedToDate, "Msg.LastModified", " AND ", " BETWEEN "))
        If pdtStartFromDate <> #1/1/1900# Or pdtStartToDate <> #1/1/1900# Then lsSql.Append(GetDateRangeFilteration(pdtStartFromDate, pdtStartToDate, "Msg.StartDate", " AND ", " BETWEEN "))
        If pdtProposalInwardFromDate <> #1/1/1900# Or pdtProposalInwardToDate <> #1/1/1900# Then lsSql.Append(GetDateRangeFilteration(pdtProposalInwardFromDate, pdtProposalInwardToDate, "PROP.InwardDate", " AND ", " BETWEEN "))


        If psDeptIDs <> "" Then lsSql.Append(" AND CM.DeptID IN (").Append(psDeptIDs).Append(") ")

        If psOriginatorState <> "" Then lsSql.Append(" AND MF.OriginatorState IN (").Append(psOriginatorState).Append(") ")
        If psResponderState <> "" Then lsSql.Append(" AND MF.ResponderState IN (").Append(psResponderState).Append(") ")
        If pdtInwardDateFrom <> #1/1/1900# Or pdtInwardDateTo <> #1/1/1900# Then lsSql.Append(GetDateRangeFilteration(pdtInwardDateFrom, pdtInwardDateTo, "MF.InwardDate", " AND ", " BETWEEN "))
        If pdtOutwardDateFrom <> #1/1/1900# Or pdtOutwardDateTo <> #1/1/1900# Then lsSql.Append(GetDateRangeFilteration(pdtOutwardDateFrom, pdtOutwardDateTo, "MF.OutwardDate", " AND ", " BETWEEN "))
        If piMsgFlowSrcClsId <> -1 Then lsSql.Append(" AND MF.MsgFlowSrcClsId = ").Append(piMsgFlowSrcClsId)
        If piMsgFlowSrcId <> -1 Then lsSql.Append(" AND MF.MsgFlowSrcId = ").Append(piMsgFlowSrcId)
        ' Whichever of BCPNO, TempNo and AutoDCRRunKey are non-blank are ORed inside one bracket,
        ' each as a contains-match. Example: BCPNO '12' and key 'K7' with no TempNo give AND (
        ' PROP.BCPNO Like '%12%' OR PROP.AutoDCRRunKey Like '%K7%' ). The outer test reads
        ' psTEMPNoLike untrimmed, so a TempNo of only spaces enters the block but adds nothing
        ' when the other two are blank.
        If psBCPNOLike.Trim <> "" Or psTEMPNoLike <> "" Or psAutoDCRRunKey <> "" Then
            If psBCPNOLike.Trim <> "" Then
                If psTEMPNoLike.Trim <> "" Then
                    If psAutoDCRRunKey.Trim <> "" Then
                        lsSql.Append(" AND ( PROP.BCPNO Like '%" & EscapeSqlText(psBCPNOLike.Trim) & "%' OR  PROP.TEMPNO Like '%" & EscapeSqlText(psTEMPNoLike.Trim) & "%' OR PROP.AutoDCRRunKey Like '%" & EscapeSqlText(psAutoDCRRunKey.Trim) & "%' ) ")
                    Else
                        lsSql.Append(" AND ( PROP.BCPNO Like '%" & EscapeSqlText(psBCPNOLike.Trim) & "%' OR  PROP.TEMPNO Like '%" & EscapeSqlText(psTEMPNoLike.Trim) & "%' ) ")
                    End If
                Else
                    If psAutoDCRRunKey.Trim <> "" Then
                        lsSql.Append(" AND ( PROP.BCPNO Like '%" & EscapeSqlText(psBCPNOLike.Trim) & "%' OR PROP.AutoDCRRunKey Like '%" & EscapeSqlText(psAutoDCRRunKey.Trim) & "%' ) ")
                    Else
                        lsSql.Append(" AND ( PROP.BCPNO Like '%" & EscapeSqlText(psBCPNOLike.Trim) & "%' ) ")
                    End If

                End If
            Else
                If psTEMPNoLike.Trim <> "" Then
                    If psAutoDCRRunKey.Trim <> "" Then
                        lsSql.Append(" AND ( PROP.TEMPNO Like '%" & EscapeSqlText(psTEMPNoLike.Trim) & "%' OR PROP.AutoDCRRunKey Like '%" & EscapeSqlText(psAutoDCRRunKey.Trim) & "%' ) ")
                    Else
                        lsSql.Append(" AND ( PROP.TEMPNO Like '%" & EscapeSqlText(psTEMPNoLike.Trim) & "%' ) ")
                    End If
                Else
                    If psAutoDCRRunKey.Trim <> "" Then
                        lsSql.Append(" AND ( PROP.AutoDCRRunKey Like '%" & EscapeSqlText(psAutoDCRRunKey.Trim) & "%' ) ")
                    End If

                End If
            End If

        End If
        ' A contains-match on the fast-track number, added independently of the file-number
        ' bracket above.
        If psFastTrackNo.Trim <> "" Then
            lsSql.Append(" AND ( PROP.FastTrackNo Like '%" & EscapeSqlText(psFastTrackNo.Trim) & "%' ) ")

        End If

        ' "ALL" is the default and adds no CaseTrack filter. Any other value, including an empty
        ' string, is matched exactly with =.
        If psCaseTrack <> "ALL" Then
            lsSql.Append(" AND PROP.CaseTrack = '" & EscapeSqlText(psCaseTrack) & "'")
        End If
        ' The test trims, but the untrimmed text is the value compared, so any surrounding spaces
        ' take part in the match. The same holds for the subtype below.
        If psCaseType.Trim <> "" Then
            lsSql.Append(" AND PROP.CaseType = '" & EscapeSqlText(psCaseType) & "'")
        End If
        If psCaseSubType.Trim <> "" Then
            lsSql.Append(" AND PROP.CaseSubType = '" & EscapeSqlText(psCaseSubType) & "'")
        End If

        ' Post ids go inside IN (...) as given, so callers pass a comma-separated list the column
        ' accepts.
        If psTargetPostID.Trim <> "" Then lsSql.Append(" AND MT.TARGETPOSTID IN (").Append(psTargetPostID).Append(" ) ")

        If psMsgSrcPostIds.Trim <> "" Then lsSql.Append(" AND Msg.MsgSrcPostId IN (").Append(psMsgSrcPostIds).Append(" ) ")
        If psCTSNOLike.Trim <> "" Then lsSql.Append(" AND PROP.CTSNO Like '" & EscapeSqlText(psCTSNOLike.Trim) & "%'")
        ' AreaCode and ReservationID are not qualified with a table alias. They resolve to the
        ' proposal columns only while no other joined table has a column of the same name.
        If piAreaCode <> -1 Then lsSql.Append(" AND AreaCode = ").Append(piAreaCode)
        ' psReservationOprator is placed between the column and the value, so '>' with 0 yields '
        ' AND ReservationID >0'. The default '=' gives an equality test.
        If piReservationID <> -1 Then lsSql.Append(" AND ReservationID ").Append(psReservationOprator).Append(piReservationID)
        If psPlotNo.Trim <> "" Then lsSql.Append(" AND PROP.PlotNo Like '" & EscapeSqlText(psPlotNo.Trim) & "%'")
        If psFinalPlotNo.Trim <> "" Then lsSql.Append(" AND PROP.FinalPlotNo Like '" & EscapeSqlText(psFinalPlotNo.Trim) & "%'")
        If psHissaNo.Trim <> "" Then lsSql.Append(" AND PROP.HissaNo Like '" & EscapeSqlText(psHissaNo.Trim) & "%'")
        If psTikaNo.Trim <> "" Then lsSql.Append(" AND PROP.TikaNo Like '" & EscapeSqlText(psTikaNo.Trim) & "%'")
        If psGutNo.Trim <> "" Then lsSql.Append(" AND PROP.GutNo Like '" & EscapeSqlText(psGutNo.Trim) & "%'")
        If psOwnerFName.Trim <> "" Then lsSql.Append(" AND PROP.OwnerFName Like '" & EscapeSqlText(psOwnerFName.Trim) & "%'")
        ' The Sector, WardId, PahPeth and ApprovedById lists are placed inside IN (...) as given.
        ' Callers supply ready-made comma-separated lists.
        If psSector.Trim <> "" Then lsSql.Append(" AND PROP.Sector In (" & psSector & ")")

        If psWardId.Trim <> "" Then lsSql.Append(" AND PROP.WardId In (" & psWardId & ")")

        If psPahPeth.Trim <> "" Then lsSql.Append(" AND PROP.PahPeth In (" & psPahPeth & ")")

        If psDeveloperName.Trim <> "" Then lsSql.Append(" AND PROP.DeveloperName ='" & EscapeSqlText(psDeveloperName) & "'")

        ' The enum is written into the SQL as its integer value.
        If penMessageMode <> enMessageMode.None Then lsSql.Append(" AND Msg.MessageMode = ").Append(CInt(penMessageMode))
        If psApprovedBy.Trim <> "" Then lsSql.Append(" AND PROP.ApprovedById IN (" & psApprovedBy & ")")
        If pdtStatusDateFrom <> #1/1/1900# Or pdtStatusDateTo <> #1/1/1900# Then lsSql.Append(GetDateRangeFilteration(pdtStatusDateFrom, pdtStatusDateTo, "Msg.StatusDate", " AND ", " BETWEEN "))

        If psSortBy <> "" Then
            lsSql.Append(" Order By ").Append(psSortBy)
            If pbSortAscending = False Then lsSql.Append(" DESC ")
        End If

        Return clsDataAccessFunctions.GetData(lsSql.ToString, "", Nothing, "DataSource").Tables(0)

    End Function
    ''' <summary>
    ''' Counts flow-target rows for proposals linked through BP_ProposalMessages whose flow status
    ''' is 0, 1 or 2 and whose responder-active flag is '1', '2' or '3'. Unlike the shared searches,
    ''' these optional filters use 0 or an empty list to mean not set. The count is of joined rows,
    ''' so a message with two open targets counts twice.
    ''' </summary>
    Public Function GetAllApplicationByID(Optional ByVal piMsgTypeID As Integer = 0, Optional ByVal piMsgSubTypeID As Integer = 0, Optional ByVal psPostID As String = "", Optional ByVal piState As Integer = 0) As Integer
        Dim lsSql As String
        lsSql = "SELECT COUNT(*) as cnt FROM Message  MSG " & _
                "INNER JOIN MESSAGE_FLOW MF ON MF.MSGID = MSG.MSGID " & _
                "INNER JOIN MESSAGE_FLOW_TARGET MT ON MT.FLOWID = MF.FLOWID " & _
                "INNER JOIN " & GetDatabaseName("TCDataSource") & "." & DBUser & _
                "BP_ProposalMessages PRMSG ON PRMSG.MessageID = Msg.MsgID " & _
                "INNER JOIN " & GetDatabaseName("TCDataSource") & "." & DBUser & _
                "BPPMC_TemplateProposals PROP ON PROP.ProposalId = PRMSG.ProposalId  " & _
                "WHERE FLOWSTATUS IN (0,1,2) And MT.ResponderActive IN ('1', '2', '3')"
        If piMsgTypeID > 0 Then lsSql = lsSql & " AND MSG.MSGTYPID = " & piMsgTypeID
        If piState > 0 Then lsSql = lsSql & " AND MSG.State = " & piState
        If piMsgSubTypeID > 0 Then lsSql = lsSql & " AND MSG.MSGSUBTYPID = " & piMsgSubTypeID
        If psPostID <> "" Then lsSql = lsSql & " AND MT.TARGETPOSTID IN (" & psPostID & " )"
        ' COUNT(*) always returns one row, so Rows(0) exists even when nothing matches, and the
        ' result is then 0.
        Return clsDataAccessFunctions.GetData(lsSql, "", Nothing, "DataSource").Tables(0).Rows(0).Item("cnt")
    End Function



    ''' <summary>
    ''' Returns the attachment rows of one message, optionally narrowed by attach order, size,
    ''' extension and document category. Extension matching ignores case because both the column and
    ''' the quoted value are upper-cased, so 'pdf' matches 'PDF'. If an exception occurs, it is
    ''' logged and the function ends without reaching Return, so the caller receives Nothing.
    ''' </summary>
    Public Shared Function GetApprovedDrawing(ByVal piMsgId As Integer, Optional ByVal piAttachOrder As Integer = -1, _
                                   Optional ByVal piAttachSize As Integer = -1, Optional ByVal psSortBy As String = "AttachID", _
                                   Optional ByVal pbSortAscending As Boolean = False, Optional ByVal psExtensionType As String = "", Optional ByVal piDocCategory As Integer = 0) As DataSet
        Dim lsSql As String
        Try
            lsSql = "SELECT AttachID, MsgId, FlowId, Attachment, AttachSize, Extension, " & _
                          "AttachedBy,AttachedOn, " & _
                          "AttachedFileName, AttachOrder," & _
                          "Remarks, FolderName, IsUploadedByAutoDCR, VirtualPath,CMSPath,Version,DocCategory  FROM Message_Flow_Attachments " & _
                          "WHERE MsgId = " & piMsgId
            If piAttachOrder <> -1 Then lsSql = lsSql & " And AttachOrder = " & piAttachOrder
            If piAttachSize <> -1 Then lsSql = lsSql & " And AttachSize = " & piAttachSize
            If Trim(psExtensionType) <> "" Then lsSql = lsSql & " And Upper(Extension) = " & UCase(GetQuote(psExtensionType, False))
            ' A category of 0 or less means any category.
            If piDocCategory > 0 Then lsSql = lsSql & " And DocCategory = " & piDocCategory
            ' A non-empty psSortBy sorts by that column, descending unless pbSortAscending is
            ' True. An empty one lists the oldest attachment first by AttachedOn.
            If psSortBy <> "" Then
                lsSql = lsSql & " Order By " & psSortBy
                If pbSortAscending = False Then lsSql = lsSql & " DESC "
            Else
                lsSql = lsSql & " ORDER BY AttachedOn ASC"
            End If

            Return clsDataAccessFunctions.GetData(lsSql, "", Nothing, "DataSource")
        Catch ex As Exception
            ErrorLog(Today(), "CSMsgFlow", "vMsgDocument", "GetApprovedDrawing", ex.Message)
        Finally
            ' Clearing the local has no effect on the value already returned.
            lsSql = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Highest FlowID recorded for the message in Message_Flow, optionally limited to one action
    ''' type and flow group. isnull turns no flows into 0, and MAX always returns one row, so
    ''' Rows(0) is present. No return type is declared, so the value comes back as Object.
    ''' </summary>
    Public Shared Function GetMaxFlowID(ByVal piMsgID As Long, Optional ByVal piActionType As Integer = -1, Optional ByVal piFlowGroup As Integer = -1)
        Dim lsSql As String
        lsSql = "SELECT isnull(MAX(FLOWID),0) as FLOWID FROM Message_Flow " & _
                "WHERE MsgID = " & piMsgID
        If piActionType <> -1 Then lsSql = lsSql & " And ActionType=" & piActionType
        If piFlowGroup <> -1 Then lsSql = lsSql & " And FlowGroup=" & piFlowGroup

        Return clsDataAccessFunctions.GetData(lsSql, "", Nothing, "DataSource").Tables(0).Rows(0).Item("FLOWID")
    End Function
    ''' <summary>
    ''' Same as GetMaxFlowID but reads Message_Flow_Target, filtering that table's ActionType and
    ''' FlowGroup columns when they are given.
    ''' </summary>
    Public Shared Function GetMaxTragetFlowID(ByVal piMsgID As Long, Optional ByVal piActionType As Integer = -1, Optional ByVal piFlowGroup As Integer = -1)
        Dim lsSql As String
        lsSql = "SELECT isnull(MAX(FLOWID),0) as FLOWID FROM Message_Flow_Target " & _
                "WHERE MsgID = " & piMsgID
        If piActionType <> -1 Then lsSql = lsSql & " And ActionType=" & piActionType
        If piFlowGroup <> -1 Then lsSql = lsSql & " And FlowGroup=" & piFlowGroup

        Return clsDataAccessFunctions.GetData(lsSql, "", Nothing, "DataSource").Tables(0).Rows(0).Item("FLOWID")
    End Function

    ''' <summary>
    ''' Largest BillNo across all Message rows. It is 0 when the table is empty or every BillNo is
    ''' NULL. Returned as Object.
    ''' </summary>
    Public Shared Function GetMaxBillNo()
        Dim lsSql As String
        lsSql = "SELECT isnull(MAX(BillNo),0) as BillNo FROM Message "

        Return clsDataAccessFunctions.GetData(lsSql, "", Nothing, "DataSource").Tables(0).Rows(0).Item("BillNo")
    End Function


    ''' <summary>
    ''' Returns every column of one Message_Flow row by id. An unknown id gives a table with no
    ''' rows.
    ''' </summary>
    Public Shared Function GetPrevFlow(ByVal piFlowID As Long) As DataSet
        Dim lsSql As String
        lsSql = "SELECT * FROM Message_Flow " & _
                "WHERE FlowID = " & piFlowID
        Return clsDataAccessFunctions.GetData(lsSql, "", Nothing, "DataSource")
    End Function


    ''' <summary>
    ''' Finds a flow of the message sent to piTargetID while the originator was in state
    ''' piOriginatorState. Returns its FlowID, or 0 when nothing matches. There is no ORDER BY, so
    ''' with several matches the row returned is whichever the database lists first.
    ''' </summary>
    Public Shared Function GetSrcFlowID(ByVal piMsgID As Long, ByVal piTargetID As Integer, ByVal piOriginatorState As Integer)
        Dim lsSql As String
        lsSql = "SELECT MF.FlowID FROM Message_Flow MF Inner Join Message_Flow_Target MFT On MF.FlowID=MFT.FlowID " & _
                "WHERE MF.MsgID = " & piMsgID
        lsSql = lsSql & " And MFT.TargetID=" & piTargetID & " And OriginatorState=" & piOriginatorState

        Dim lhDataset As DataSet = clsDataAccessFunctions.GetData(lsSql, "", Nothing, "DataSource")
        If lhDataset.Tables(0).Rows.Count > 0 Then
            Return lhDataset.Tables(0).Rows(0).Item("FLOWID")
        Else
            Return 0
        End If

    End Function
    ''' <summary>
    ''' Sets OriginatorState on one flow with no transaction handling of its own. It is declared as
    ''' a Function but returns no value, so callers receive Nothing.
    ''' </summary>
    Public Shared Function UpdateOriginator(ByVal piFlowID As Integer, ByVal piOriginatorType As Integer)
        Dim lsSql As String
        lsSql = "Update Message_Flow Set OriginatorState = " & piOriginatorType & " Where FlowID=" & piFlowID
        clsDataAccessFunctions.UpdateData(lsSql, "DataSource")
    End Function


    ''' <summary>
    ''' Returns the flow and target rows of the message whose flow was addressed to the given
    ''' designation and whose target has the given responder-active value, including each
    ''' TargetPostID.
    ''' </summary>
    Public Shared Function GetCurrentTargetPostID(ByVal piMsgID As Long, ByVal piDesignID As Integer, ByVal piResponderActive As Integer) As DataSet
        Dim lsSql As String
        lsSql = "SELECT MF.FlowID, MFT.TargetID, MFT.TargetPostID  FROM Message_Flow MF Inner Join Message_Flow_Target MFT On MF.FlowID=MFT.FlowID " & _
                "WHERE MF.MsgID = " & piMsgID
        lsSql = lsSql & " And MF.TargetDesignationID=" & piDesignID & " And MFT.ResponderActive=" & piResponderActive
        Return clsDataAccessFunctions.GetData(lsSql, "", Nothing, "DataSource")
    End Function
    ''' <summary>
    ''' Combines approved live proposals (message State 3, CaseType 1) with rows from
    ''' OldProposalDetails using UNION ALL. The two SELECTs line up by position. The first fills the
    ''' legacy-only columns (ApprovedOn, Remark, the area figures) with constants, and the second
    ''' does the same for MsgId, BCPNO, TempNo and RevProposalId, so a new column must be added to
    ''' both in the same place. Plot-area bounds of 0 mean no bound.
    ''' </summary>
    Public Shared Function GetSearchResult(Optional ByVal piMsgTypId As Integer = -1, _
                             Optional ByVal piMsgSubTypId As Integer = -1, _
                             Optional ByVal psCtsSurveyNo As String = "", _
                             Optional ByVal psSurveyNo As String = "", _
                             Optional ByVal psArchitectName As String = "", _
                             Optional ByVal psDeveloper As String = "", _
                             Optional ByVal psVillageName As String = "", _
                             Optional ByVal msCaseTrack As String = "", _
                             Optional ByVal piVillegeId As String = "", _
                             Optional ByVal piPlotAreaFrom As Double = 0, _
                             Optional ByVal piPlotAreaTo As Double = 0) As DataSet
        Dim lsSql As New System.Text.StringBuilder()

        ' DISTINCT applies only to this first SELECT. UNION ALL keeps duplicates between the two
        ' parts.
        lsSql.Append("SELECT DISTINCT  isNull(PROP.ProposalID,0) as ProposalID, PROP.AreaCode as VillageId,").Append _
        ("RL.LOCATIONNAME as VillageName,isNull(PlotNo,'') as SurveyNo ").Append _
        (",isNull(CTSNo,'') as CtsSurveyNo,PROP.ApplicantName as Developer,").Append _
        ("PROP.ArchitectTypeName as ArchitectName,isNull(PROP.PlotArea,0) as PlotArea,").Append _
        ("PROP.CaseTrack, Msg.MsgId,PROP.BCPNO,PROP.TempNo,'1/1/1900' as ApprovedOn,'' as Remark,0 as RoadArea,0 as TDRArea,0 as TotalArea,0 as NetPlotArea,").Append _
        ("Isnull(DBO.CheckRevProposalCC(BCPNo,'1'),'') as MainCC,Isnull(DBO.CheckRevProposalCC(BCPNo,'2'),'') as LastCC,Isnull(DBO.CheckProposalOCC(BCPNo),'') as PartOrFullCC, ").Append _
        ("Isnull(DBO.GetReviseProposalId(BCPNo,'2'),'') as RevProposalId FROM MESSAGE MSG ").Append _
        ("INNER JOIN BPPMC_TemplateProposals PROP ON Msg.MsgID = PROP.DocId ").Append _
        ("INNER JOIN RECORD$LOCATION RL ON RL.LOCATIONID = PROP.AREACODE ").Append _
        ("WHERE MsgClsId = 6 AND MsgSubClsId = 1 And Msg.State=3 And PROP.CaseType=1 ")

        ' Type, subtype and CaseTrack filters apply only to the live proposals. The legacy half
        ' below has no equivalent.
        If piMsgTypId <> -1 Then lsSql.Append(" AND Msg.MsgTypId = ").Append(piMsgTypId)
        If piMsgSubTypId <> -1 Then lsSql.Append(" AND Msg.MsgSubTypId = ").Append(piMsgSubTypId)
        If psCtsSurveyNo.Trim <> "" Then lsSql.Append(" AND UPPER(PROP.CTSNO) Like '" & EscapeSqlText(psCtsSurveyNo.Trim.ToUpper) & "%' ")
        If psSurveyNo.Trim <> "" Then lsSql.Append(" AND UPPER(PROP.PlotNo) Like '" & EscapeSqlText(psSurveyNo.Trim.ToUpper) & "%' ")
        If psArchitectName.Trim <> "" Then lsSql.Append(" AND UPPER(PROP.ArchitectTypeName) Like '%" & EscapeSqlText(psArchitectName.Trim.ToUpper) & "%' ")
        If psDeveloper.Trim <> "" Then lsSql.Append(" AND UPPER(PROP.ApplicantName) Like '%" & EscapeSqlText(psDeveloper.Trim.ToUpper) & "%' ")
        If psVillageName.Trim <> "" Then lsSql.Append(" AND UPPER(RL.LOCATIONNAME) Like '" & EscapeSqlText(psVillageName.Trim.ToUpper) & "%' ")
        If Trim(piVillegeId) <> "" Then lsSql.Append(" AND PROP.AreaCode IN (" & piVillegeId & ")")
        ' With no CaseTrack, the live part excludes 'OC'. With one, only that exact value is kept,
        ' bound as @CaseTrack.
        If Trim(msCaseTrack) = "" Then lsSql.Append(" AND PROP.CaseTrack <> 'OC' ") Else lsSql.Append(" AND PROP.CaseTrack IN (@CaseTrack) ")
        If piPlotAreaFrom > 0 Then lsSql.Append(" And PROP.PlotArea >=").Append(piPlotAreaFrom)
        If piPlotAreaTo > 0 Then lsSql.Append(" And PROP.PlotArea <=").Append(piPlotAreaTo)
        ' Everything before this point is the first SELECT. The filters below repeat the same
        ' criteria against the legacy column names.
        lsSql.Append(" UNION ALL ")

        ' WHERE(1 = 1) lets every following filter start with AND, whether or not an earlier
        ' filter was added.
        lsSql.Append("SELECT Id as ProposalID,VillegeId, VillageName,SurveyNo,CtsSurveyNo,Developer,").Append _
        ("ArchitectName,PlotArea, CaseTrack,0 as MsgId,'' as BCPNO, '' as TempNo,").Append _
        ("ApprovedOn, Remark ,RoadArea,TDRArea,TotalArea,NetPlotArea,MainCC,LastCC,PartOrFullCC, 0 as RevProposalId FROM OldProposalDetails ").Append _
        ("WHERE(1 = 1 )")

        If psCtsSurveyNo.Trim <> "" Then lsSql.Append(" AND UPPER(CtsSurveyNo) Like '" & EscapeSqlText(psCtsSurveyNo.Trim.ToUpper) & "%' ")
        If psSurveyNo.Trim <> "" Then lsSql.Append(" AND UPPER(SurveyNo) Like '" & EscapeSqlText(psSurveyNo.Trim.ToUpper) & "%' ")
        If psArchitectName.Trim <> "" Then lsSql.Append(" AND UPPER(ArchitectName) Like  '%" & EscapeSqlText(psArchitectName.Trim.ToUpper) & "%' ")
        If psDeveloper.Trim <> "" Then lsSql.Append(" AND UPPER(Developer) Like '%" & EscapeSqlText(psDeveloper.Trim.ToUpper) & "%' ")
        If psVillageName.Trim <> "" Then lsSql.Append(" AND UPPER(VillageName) Like '" & EscapeSqlText(psVillageName.Trim.ToUpper) & "%' ")
        If Trim(piVillegeId) <> "" Then lsSql.Append(" AND VillegeId IN (" & piVillegeId & ") ")
        If piPlotAreaFrom > 0 Then lsSql.Append(" And PlotArea >=").Append(piPlotAreaFrom)
        If piPlotAreaTo > 0 Then lsSql.Append(" And PlotArea <=").Append(piPlotAreaTo)
        Return clsDataAccessFunctions.GetData(Convert.ToString(lsSql), "", New Dictionary(Of String, Object) From {{"CaseTrack", msCaseTrack}}, "DataSource")
    End Function
    ''' <summary>
    ''' Searches the legacy OldProposalDetails table only. It applies the same text and village
    ''' filters as the second half of GetSearchResult. Village ids go inside IN (...) as given.
    ''' </summary>
    Public Shared Function GetOldSearchResult(Optional ByVal piMsgTypId As Integer = -1, _
                             Optional ByVal piMsgSubTypId As Integer = -1, _
                             Optional ByVal psCtsSurveyNo As String = "", _
                             Optional ByVal psSurveyNo As String = "", _
                             Optional ByVal psArchitectName As String = "", _
                             Optional ByVal psDeveloper As String = "", _
                             Optional ByVal psVillageName As String = "", _
                             Optional ByVal msCaseTrack As String = "", _
                             Optional ByVal piVillegeId As String = "") As DataSet
        Dim lsSql As New System.Text.StringBuilder()

        lsSql.Append("SELECT Id as ProposalID,VillegeId, VillageName,SurveyNo,CtsSurveyNo,Developer,").Append _
        ("ArchitectName,PlotArea, CaseTrack,0 as MsgId,'' as BCPNO, '' as TempNo,").Append _
        ("ApprovedOn, Remark ,RoadArea,TDRArea,TotalArea,NetPlotArea,MainCC,LastCC,PartOrFullCC FROM OldProposalDetails ").Append _
        ("WHERE(1 = 1 )")

        If psCtsSurveyNo.Trim <> "" Then lsSql.Append(" AND UPPER(CtsSurveyNo) Like '" & EscapeSqlText(psCtsSurveyNo.Trim.ToUpper) & "%' ")
        If psSurveyNo.Trim <> "" Then lsSql.Append(" AND UPPER(SurveyNo) Like '" & EscapeSqlText(psSurveyNo.Trim.ToUpper) & "%' ")
        If psArchitectName.Trim <> "" Then lsSql.Append(" AND UPPER(ArchitectName) Like  '%" & EscapeSqlText(psArchitectName.Trim.ToUpper) & "%' ")
        If psDeveloper.Trim <> "" Then lsSql.Append(" AND UPPER(Developer) Like '%" & EscapeSqlText(psDeveloper.Trim.ToUpper) & "%' ")
        If psVillageName.Trim <> "" Then lsSql.Append(" AND UPPER(VillageName) Like '" & EscapeSqlText(psVillageName.Trim.ToUpper) & "%' ")
        If Trim(piVillegeId) <> "" Then lsSql.Append(" AND VillegeId IN (" & piVillegeId & ") ")

        Return clsDataAccessFunctions.GetData(Convert.ToString(lsSql), "", Nothing, "DataSource")
    End Function
    ''' <summary>
    ''' Builds one date-range clause such as ' AND Msg.MsgCreateDt BETWEEN &lt;start&gt; AND
    ''' &lt;end&gt;', or returns '' when both dates are #1/1/1900#. The start begins at midnight and
    ''' the end runs to 23:59:59 of its day, so a range of 03-05-2020 to 03-05-2020 covers that
    ''' whole day. An unset end becomes Date.MaxValue, giving an open-ended range, while an unset
    ''' start stays 1/1/1900.
    ''' </summary>
    Public Shared Function GetDateRangeFilteration(ByVal pdtStartDate As Date, ByVal pdtEndDate As Date, _
                                                 ByVal psDatabaseFieldName As String, _
                                                 Optional ByVal psOperator As String = " AND ", _
                                                 Optional ByVal psRangeOperator As String = " BETWEEN ") As String
        Dim lsSql As String = ""
        ' The data source type selects the syntax. Oracle wraps each bound in TO_DATE with an
        ' explicit mask. Any other value is treated as SQL Server and takes the quoted text
        ' directly.
        Select Case UCase(clsDataAccessFunctions.GetDataSourceType)
            Case "ORACLE"
                If pdtStartDate <> #1/1/1900# Or pdtEndDate <> #1/1/1900# Then
                    ' IIf evaluates both branches before choosing, so both formatted strings are
                    ' always built. The '= Nothing' tests compare with Date's default value,
                    ' 1/1/0001, not with 1/1/1900.
                    lsSql = lsSql & " " & psOperator & _
                           psDatabaseFieldName & " " & _
                           psRangeOperator & _
                           " TO_DATE(" & _
                           clsFunctions.GetQuote(IIf(pdtStartDate = Nothing, " 1-1-1900", pdtStartDate.ToString("MM-dd-yyyy 00:00:00"))) & _
                            ",'mm-dd-yyyy HH24:MI:SS') AND TO_DATE(" & _
                           IIf(pdtEndDate = Nothing, " Date(GetDate()) ", clsFunctions.GetQuote(CDate(IIf(pdtEndDate = #1/1/1900#, Date.MaxValue, pdtEndDate)).ToString("MM-dd-yyyy 23:59:59"), False)) & _
                           ",'mm-dd-yyyy HH24:MI:SS')" & vbCrLf
                End If
            Case Else 'Default is Sql server
                If pdtStartDate <> #1/1/1900# Or pdtEndDate <> #1/1/1900# Then
                    ' Example: start 3/5/2020 and end 1/1/1900 on Msg.StartDate give ' AND
                    ' Msg.StartDate BETWEEN ' followed by the quoted 03-05-2020 00:00:00.000, AND,
                    ' and the quoted 12-31-9999 23:59:59.000.
                    lsSql = lsSql & " " & psOperator & _
                           psDatabaseFieldName & " " & _
                           psRangeOperator & _
                           " " & _
                           clsFunctions.GetQuote(IIf(pdtStartDate = Nothing, " 1-1-1900", pdtStartDate.ToString("MM-dd-yyyy 00:00:00.000"))) & _
                            " AND " & _
                           IIf(pdtEndDate = Nothing, " Date(GetDate()) ", clsFunctions.GetQuote(CDate(IIf(pdtEndDate = #1/1/1900#, Date.MaxValue, pdtEndDate)).ToString("MM-dd-yyyy 23:59:59.000"), False)) & _
                           vbCrLf

                End If
        End Select
        Return lsSql
    End Function

    ''' <summary>
    ''' Lists proposals for a target person or post with file number, proposal id and site-visit
    ''' action status. The first SELECT LEFT joins Message$ActionItem through PROP.ActionID. Unless
    ''' IsApprovedOnly is True, a UNION adds proposals whose ActionID is 0, reporting ActionID and
    ''' ActionStatus as 0. UNION removes rows that are identical across the two parts.
    ''' </summary>
    Public Shared Function GetProposalListforMobApp(Optional ByVal piMsgTypId As Integer = -1, _
                            Optional ByVal piMsgSubTypId As Integer = -1, _
                            Optional ByVal psFileNo As String = "", _
                            Optional ByVal psTempNo As String = "", _
                            Optional ByVal psState As String = "", _
                            Optional ByVal psSiteVisitStatus As String = "", _
                            Optional ByVal psResponderActive As String = "", _
                            Optional ByVal piTargetId As Integer = 0, _
                            Optional ByVal piTargetPostId As Integer = 0, _
                            Optional ByVal psSortBy As String = " PROP.InwardDate ", _
                            Optional ByVal pbSortAscending As Boolean = False, _
                            Optional ByVal psCaseType As String = "", Optional ByVal IsApprovedOnly As Boolean = False) As DataSet
        Dim lsSql As String

        lsSql = "SELECT Msg.MsgId,Msg.State,MT.TargetId, P.Name," & _
                     "CASE Prop.BCPNO  WHEN '' THEN Prop.TempNo  ELSE Prop.BCPNO END  AS FileNo " & _
                       ",IsNull(PROP.ProposalID,0) as ProposalID, MI.ActionID,MI.ActionStatus, PROP.InwardDate " & _
                           "FROM Message Msg INNER JOIN Message_Flow MF ON Msg.MsgID = MF.MsgID " & _
                           "INNER JOIN " & _
                           "BPPMC_TemplateProposals PROP ON Msg.MsgID = PROP.DocId INNER JOIN Message_Flow_Target MT ON MF.FlowId = MT.FlowId " & _
                           "LEFT OUTER JOIN Person P ON P.PersonId = MT.TargetId LEFT OUTER JOIN Message$ActionItem MI On MI.ActionID=PROP.ActionID " & _
                           "WHERE MsgClsId = 6 AND MsgSubClsId = 1 "

        If piMsgTypId <> -1 Then lsSql = lsSql & " AND Msg.MsgTypId = " & piMsgTypId
        If piMsgSubTypId <> -1 Then lsSql = lsSql & "  AND Msg.MsgSubTypId = " & piMsgSubTypId
        If piTargetId > 0 Then lsSql = lsSql & "  AND MT.TargetId = " & piTargetId
        If piTargetPostId > 0 Then lsSql = lsSql & "  AND MT.TargetPostId = " & piTargetPostId
        Dim lsCaseType As String
        ' A comma-separated case type becomes a quoted IN list: '1,2' is escaped, then each comma
        ' becomes ',' to give In ('1','2'). A single value uses =. lsCaseType is reused in the
        ' second SELECT under the same test.
        If Trim(psCaseType) <> "" Then
            lsCaseType = EscapeSqlText(psCaseType)
            If InStr(1, psCaseType, ",") > 0 Then
                lsCaseType = Replace(lsCaseType, ",", "','")
                lsSql = lsSql & "  AND PROP.CaseType In ('" & lsCaseType & "')"
            Else
                lsSql = lsSql & "  AND PROP.CaseType = '" & lsCaseType & "'"
            End If
        End If

        ' FileNo takes precedence over TempNo. When both are given, only the BCPNO contains-filter
        ' is added.
        If psFileNo.Trim <> "" Or psTempNo <> "" Then
            If psFileNo.Trim <> "" Then
                lsSql = lsSql & "  AND ( PROP.BCPNO Like '%" & EscapeSqlText(psFileNo.Trim) & "%' ) "
            Else
                lsSql = lsSql & "  AND ( PROP.TEMPNO Like '%" & EscapeSqlText(psTempNo.Trim) & "%' ) "
            End If

        End If
        If Trim(psState) <> "" Then lsSql = lsSql & " AND Msg.State IN (" & psState & ") "
        ' The site-visit status filters only the first SELECT. Rows from the ActionID 0 part are
        ' not narrowed by it.
        If Trim(psSiteVisitStatus) <> "" Then lsSql = lsSql & " AND MI.ActionStatus IN (" & psSiteVisitStatus & ") "

        If Trim(psResponderActive) <> "" Then lsSql = lsSql & " AND MT.ResponderActive IN (" & GetQuoteForIn(psResponderActive) & ") "
        ' The second SELECT repeats the target, type, case-type, file-number, state and responder
        ' filters, so both halves of the UNION are narrowed the same way.
        If IsApprovedOnly = False Then
            lsSql = lsSql & " UNION SELECT Msg.MsgId,Msg.State,MT.TargetId, P.Name,CASE Prop.BCPNO  WHEN '' THEN Prop.TempNo  ELSE Prop.BCPNO END  " & _
                          "AS FileNo ,IsNull(PROP.ProposalID,0) as ProposalID, 0 As ActionID, 0 As ActionStatus , PROP.InwardDate FROM Message Msg " & _
                          "INNER JOIN Message_Flow MF ON Msg.MsgID = MF.MsgID INNER JOIN BPPMC_TemplateProposals PROP ON Msg.MsgID = PROP.DocId INNER JOIN Message_Flow_Target MT " & _
                          "ON MF.FlowId = MT.FlowId LEFT OUTER JOIN Person P ON P.PersonId = MT.TargetId " & _
                          "WHERE MsgClsId = 6 AND MsgSubClsId = 1 And PROP.ActionID=0 "

            If piMsgTypId <> -1 Then lsSql = lsSql & " AND Msg.MsgTypId = " & piMsgTypId
            If piMsgSubTypId <> -1 Then lsSql = lsSql & "  AND Msg.MsgSubTypId = " & piMsgSubTypId
            If piTargetId > 0 Then lsSql = lsSql & "  AND MT.TargetId = " & piTargetId
            If piTargetPostId > 0 Then lsSql = lsSql & "  AND MT.TargetPostId = " & piTargetPostId
            If Trim(psCaseType) <> "" Then
                If InStr(1, psCaseType, ",") > 0 Then
                    lsSql = lsSql & "  AND PROP.CaseType In ('" & lsCaseType & "')"
                Else
                    lsSql = lsSql & "  AND PROP.CaseType = '" & lsCaseType & "'"
                End If
            End If
            If psFileNo.Trim <> "" Or psTempNo <> "" Then
                If psFileNo.Trim <> "" Then
                    lsSql = lsSql & "  AND ( PROP.BCPNO Like '%" & EscapeSqlText(psFileNo.Trim) & "%' ) "
                Else
                    lsSql = lsSql & "  AND ( PROP.TEMPNO Like '%" & EscapeSqlText(psTempNo.Trim) & "%' ) "
                End If

            End If
            If Trim(psState) <> "" Then lsSql = lsSql & " AND Msg.State IN (" & psState & ") "

            If Trim(psResponderActive) <> "" Then lsSql = lsSql & " AND MT.ResponderActive IN (" & GetQuoteForIn(psResponderActive) & ") "
            ' ORDER BY is appended only here, after the last SELECT, where it sorts the whole
            ' UNION. With IsApprovedOnly True the result has no ORDER BY.
            If psSortBy <> "" Then
                lsSql = lsSql & " Order By " & psSortBy
                If pbSortAscending = False Then lsSql = lsSql & " DESC "
            End If
        End If


        Return clsDataAccessFunctions.GetData(lsSql, "", Nothing, "DataSource")
    End Function
    ''' <summary>
    ''' Returns the ThreadId of one message. It returns 0 when the message is missing or its
    ''' ThreadId is NULL. A type or subtype of -1 skips that check. If an exception occurs, it is
    ''' logged and the function ends without reaching Return, giving the Integer default 0.
    ''' </summary>
    Public Function GetThreadIdByMsgId(ByVal piMsgTypId As Integer, _
                            ByVal piMsgSubTypId As Integer, _
                       ByVal piMsgId As Integer) As Integer
        Dim lhDataset As DataSet
        Dim lsSql As New System.Text.StringBuilder

        Try

            lsSql.Append(" Select Isnull(ThreadId,0) as ThreadId From Message ").Append(" Where MsgId = ").Append(piMsgId)
            If piMsgTypId <> -1 Then lsSql.Append(" AND MsgTypId = ").Append(piMsgTypId)
            If piMsgSubTypId <> -1 Then lsSql.Append(" AND MsgSubTypId = ").Append(piMsgSubTypId)

            lhDataset = clsDataAccessFunctions.GetData(lsSql.ToString, "", Nothing, "DataSource")
            If lhDataset.Tables(0).Rows.Count > 0 Then
                Return lhDataset.Tables(0).Rows(0).Item("ThreadId")
            Else
                Return 0
            End If
        Catch ex As Exception
            ErrorLog(Today(), "RALNETEC.BPAMS", "CSMsgFLow", "GetThreadIdByMsgId", ex.Message)
        Finally
            ' The value is read out before Finally runs, so disposing the DataSet does not affect
            ' the returned Integer.
            If lhDataset IsNot Nothing Then lhDataset.Dispose()
            lhDataset = Nothing
            lsSql = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns a MsgId from the thread, or 0 when there is none. When several messages share the
    ''' thread, the one returned is whichever the database lists first, since there is no ORDER BY.
    ''' Exceptions are logged and give 0.
    ''' </summary>
    Public Function GetMsgIdByThreadId(ByVal piMsgTypId As Integer, _
                          ByVal piMsgSubTypId As Integer, _
                      ByVal piThreadId As Integer) As Integer
        Dim lhDataset As DataSet
        Dim lsSql As New System.Text.StringBuilder


        Try

            lsSql.Append(" Select Isnull(MsgId,0) as MsgId From Message ").Append(" Where ThreadId = ").Append(piThreadId)
            If piMsgTypId <> -1 Then lsSql.Append(" AND MsgTypId = ").Append(piMsgTypId)
            If piMsgSubTypId <> -1 Then lsSql.Append(" AND MsgSubTypId = ").Append(piMsgSubTypId)

            lhDataset = clsDataAccessFunctions.GetData(lsSql.ToString, "", Nothing, "DataSource")
            If lhDataset.Tables(0).Rows.Count > 0 Then
                Return lhDataset.Tables(0).Rows(0).Item("MsgId")
            Else
                Return 0
            End If
        Catch ex As Exception
            ErrorLog(Today(), "RALNETEC.BPAMS", "CSMsgFLow", "GetMsgIdByThreadId", ex.Message)
        Finally
            If lhDataset IsNot Nothing Then lhDataset.Dispose()
            lhDataset = Nothing
            lsSql = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns every message in a thread with type, subtype, state and subject. The results can be
    ''' narrowed by comma-separated type, subtype and state lists placed inside IN (...). Unlike the
    ''' two lookups above, an exception is logged and then rethrown to the caller.
    ''' </summary>
    Public Function GetMessagesByThreadId(ByVal piThreadId As Integer, Optional ByVal psMsgTypId As String = "", _
    Optional ByVal psMsgSubTypId As String = "", Optional ByVal psState As String = "") As DataSet
        Dim lhDataset As DataSet
        Dim lsSql As New System.Text.StringBuilder


        Try

            lsSql.Append(" Select Isnull(MsgId,0) as MsgId,MsgTypId,MsgSubTypId,State,ThreadId, Subject From Message ").Append(" Where ThreadId = ").Append(piThreadId)
            If Trim(psMsgTypId) <> "" Then lsSql.Append(" AND MsgTypId IN (" & psMsgTypId & ")")
            If Trim(psMsgSubTypId) <> "" Then lsSql.Append(" AND MsgSubTypId IN (" & psMsgSubTypId & ")")
            If Trim(psState) <> "" Then lsSql.Append(" AND State IN (" & psState & ")")


            lhDataset = clsDataAccessFunctions.GetData(lsSql.ToString, "", Nothing, "DataSource")
            Return lhDataset
        Catch ex As Exception
            ErrorLog(Today(), "RALNETEC.BPAMS", "CSMsgFLow", "GetMessagesByThreadId", ex.Message)
            Throw ex
        Finally
            If lhDataset IsNot Nothing Then lhDataset.Dispose()
            lhDataset = Nothing
            lsSql = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Doubles each single quote so the text can sit inside a quoted SQL literal: it's becomes
    ''' it''s. Nothing is returned unchanged. % and _ are left as they are, so they keep their LIKE
    ''' meaning in the filters above.
    ''' </summary>
    Private Shared Function EscapeSqlText(ByVal psValue As String) As String
        If psValue Is Nothing Then Return psValue
        Return psValue.Replace("'", "''")
    End Function
End Class
