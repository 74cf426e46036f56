Imports System.Text
Imports RALNETEC.DataAccess

Imports CSWorkFlow.VMsgFlow
''' <summary>
''' Holds one workflow message row together with its lazily loaded thread, flows, attachments,
''' source person and previous message, and writes them back. CreateMessage and Update each open a
''' transaction and then run the matching "WithNoTransaction" routine, which builds the SQL and then
''' saves the child objects.
''' </summary>
Public Class Message

#Region "Declarations"
    Private mbtClassId As Byte
    Private mbtSubClassID As Byte
    Private mbtTypeID As Byte
    Private mbtSubTypeID As Byte
    Private miLeafID As Integer
    ''' <summary>
    ''' When True, UpdateMsgWithNoTransaction writes ThreadId and Subject, copies Subject onto the
    ''' thread and saves the thread in the same pass.
    ''' </summary>
    Public ThreadChanged As Boolean
    Private mThread As VThread
    Public Subject As String
    Public StateChanged As Boolean
    Public State As clsMsgCommon.MsgState
    Public MsgSrcClsId As Long
    Public MsgSrcId As Long
    Public MsgSrcPostId As Long
    Public CurrentDesignationID As Long
    Public iStatusReason As Short
    Public iCurrentDesignation As Integer
    Public iPhaseID As Short
    ''' <summary>
    ''' AlarmSentChanged and RatingChanged each gate their own column in UpdateMsgWithNoTransaction;
    ''' when False the stored column keeps its old value.
    ''' </summary>
    Public AlarmSentChanged As Boolean
    Public AlarmSent As Integer
    Public RatingChanged As Boolean
    Public Rating As Integer
    ''' <summary>
    ''' Gates the large block of UpdateMsgWithNoTransaction: source, previous message, priority,
    ''' Resolved, OriginatorActive, medium, State and all bill, draft and office columns. None of
    ''' those columns are saved unless this flag is True. MarkDelete and MarkRecover set it.
    ''' </summary>
    Public MessageManagementChanged As Boolean
    ''' <summary>
    ''' Cached source object filled by MsgSource. When it is set, its ClassId and LeafId are written
    ''' in place of MsgSrcClsId and MsgSrcId on both insert and update.
    ''' </summary>
    Private mMsgSource As Object
    Public MessageSourceAddr As String
    Public MessageDestinationAddr As String
    ''' <summary>
    ''' Used by UpdateMsgWithNoTransaction for PrevMsgId, while insert uses PrvMsgId. Changing
    ''' PrvMsgId alone does not change the stored column on update.
    ''' </summary>
    Private mPreviousMessage As Message
    Public PrvMsgId As Long
    Public MessageMedium As clsMsgCommon.Message_Mediums
    Private mExternalTargets As Collection
    Public Priority As Integer
    Public CreationDate As Date
    Private mKeyWords As Collection
    Public Resolved As Boolean
    ''' <summary>
    ''' Set to 1 by the parameterless constructor and by MarkRecover, and to 2 by MarkDelete when
    ''' the caller is the source originator.
    ''' </summary>
    Public OriginatorActive As Byte
    Private myCategory As CoServer.ObjectCategory
    Private mlCategoryId As Long
    Public MsgBodyChanged As Boolean
    ''' <summary>
    ''' Starts as an empty string rather than Nothing, so a new message with no body still supplies
    ''' a string to GetQuote.
    ''' </summary>
    Public MsgBody As String = ""
    Private mdtLastAccessed As Date
    Private mdLevel As Double
    Private mdtLastModified As Date
    Private mbCreateThread As Boolean
    ''' <summary>
    ''' Always written by UpdateMsgWithNoTransaction, with no change flag.
    ''' </summary>
    Private miLastAttachOrder As Integer
    ''' <summary>
    ''' Nothing means "not loaded yet". The MessageFlows getter fills it on first read.
    ''' </summary>
    Private marrMessageFlows As ArrayList
    ''' <summary>
    ''' Nothing means "not loaded yet". The Attachments getter fills it from
    ''' Message_Flow_Attachments on first read.
    ''' </summary>
    Private marrAttachments As ArrayList
    ''' <summary>
    ''' Snapshot row made by GetRowForHistory. Update compares its Original and Current versions to
    ''' decide whether to write a Message_History row.
    ''' </summary>
    Public MessageRow As DataRow
    Private mdtStartDate As Date
    Private miStateChngeByPostId As Integer

    Private miBillStatus As enBillStatus
    Private miMessageMode As enMessageMode
    Private msMessageNo As String
    Private miValidity As Integer
    Private mdtBillDate As Date
    Private miBillNo As Integer
    Private mdTransactionArea As Double

    Private mdtStatusDate As Date
    Private miDraftState As Integer
    Private miIsIntegrated As enIntegrated
    Private miOfficeId As Integer
    Private miPOfficeId As Integer
    ''' <summary>
    ''' The BillStatus, MessageMode and IsIntegrated columns hold these enum values, written by the
    ''' insert, the management block of the update and the single-column update methods.
    ''' </summary>
    Public Enum enBillStatus
        Unpaid = 0
        Paid = 1
        Not_to_be_paid = 2
    End Enum
    Public Enum enMessageMode
        None = 0
        Draft = 1
        Final = 2
    End Enum
    Public Enum enIntegrated
        NA = 0
        No = 1
        Yes = 2
    End Enum
    Private mdtSubmittedON As Date

#End Region

#Region "Methods"
#Region "Save Methods"
    ' Insert
    ' ======

    '
    ' Create Message without Transaction
    ' ----------------------------------

    Protected Sub CreateMsgWithNoTransaction()
        Dim sSql As StringBuilder
        ' Order matters. The thread is created first so that its LeafId can go into ThreadId, then
        ' the Message row is inserted. Flows and attachments follow, because they need the new
        ' LeafID, and the thread is saved last.
        Try
            sSql = New StringBuilder
            LastModified = Now
            ' A thread with LeafId 0 has not been saved. For an unsaved message, the Thread getter
            ' hands back a fresh VThread, so this branch gives a new message its own thread with
            ' the same subject and start date.
            If Thread.LeafId = 0 Then
                Thread.Subject = Subject
                Thread.StartDate = CreationDate
                Thread.StartMessage = Me
                Thread.CreateThread(TypeID, SubTypeID)
            End If

            ' The 39 column names and the values appended after them must stay in the same order.
            ' Adding a column means adding both a name here and a value at the matching position
            ' below.
            sSql.Append("INSERT INTO Message(").Append(" MsgClsId, MsgSubClsId, MsgTypId, MsgSubTypId, ").Append(" LastAccessed, LastModified, ").Append(" ThreadId, Subject, State, AlarmSent, Rating, ").Append(" MsgSrcClsId, MsgSrcId, MsgSrcPostId,").Append(" PrevMsgId, MsgMedium, ").Append(" MsgPriority, MsgCreateDt, ").Append(" Resolved, OriginatorActive, ").Append(" MessageBody, CategoryId, ").Append(" TotalTimeSpend, StatusReason, StartDate, StateChngeByPostId, BillStatus,MessageMode, MessageNo, Validity, BillDate, BillNo, TransactionArea, StatusDate, DraftState, IsIntegrated, OfficeId, POfficeId, SubmittedON ) ").Append("VALUES( ").Append(ClassID).Append(", ").Append(SubClassID).Append(", ").Append(TypeID).Append(", ").Append(SubTypeID).Append(", ").Append(clsFunctions.GetQuote(LastAccessed, False)).Append(", ").Append(clsFunctions.GetQuote(LastModified, False)).Append(", ").Append(Thread.LeafId).Append(", ").Append(clsFunctions.GetQuote(Subject, False)).Append(", ").Append(State).Append(", ").Append(AlarmSent).Append(", ").Append(Rating).Append(", ")

            ' The source object takes precedence. Otherwise, MsgSrcId 0 stores NULL in both
            ' columns: for example, MsgSrcClsId 3 with MsgSrcId 0 still writes NULL,NULL. Reading
            ' MsgSource runs its lazy lookup when no object is cached.
            If Not MsgSource Is Nothing Then
                sSql.Append(MsgSource.ClassId).Append(", ").Append(MsgSource.LeafId).Append(", ")
            Else
                If MsgSrcId = 0 Then
                    sSql.Append("NULL,NULL, ")
                Else
                    sSql.Append(MsgSrcClsId & "," & MsgSrcId & ",")
                End If
            End If

            ' Zero or negative post ids are stored as NULL, not as the number.
            If MsgSrcPostId > 0 Then
                sSql.Append(MsgSrcPostId).Append(", ")
            Else
                sSql.Append("NULL, ")
            End If

            ' Unlike the source post, a missing previous message is stored as 0, not NULL.
            If PrvMsgId > 0 Then
                sSql.Append(PrvMsgId).Append(", ")
            Else
                sSql.Append("0, ")
            End If
            ' Resolved goes through clsMsgCommon.GetBoolVal, so the column receives that helper's
            ' encoding of the Boolean rather than the Boolean itself.
            sSql.Append(clsFunctions.GetQuote(MessageMedium, False)).Append(", ").Append(Priority).Append(", ").Append(clsFunctions.GetQuote(CreationDate, False)).Append(", ").Append((clsMsgCommon.GetBoolVal(Resolved))).Append(", ").Append(OriginatorActive).Append(", ").Append(clsFunctions.GetQuote(MsgBody, False)).Append(", ")

            If mlCategoryId > 0 Then
                sSql.Append(mlCategoryId).Append(", ")
            Else
                sSql.Append("0, ")
            End If
            ' TotalTimeSpend is always inserted as 0; no member of this class supplies it.
            sSql.Append(0).Append(", ")
            sSql.Append(iStatusReason).Append(",")
            sSql.Append(clsFunctions.GetQuote(mdtStartDate, False)).Append(",")
            sSql.Append(miStateChngeByPostId).Append(", ")
            sSql.Append(miBillStatus).Append(",")
            sSql.Append(miMessageMode).Append(",")
            sSql.Append(clsFunctions.GetQuote(msMessageNo, False)).Append(",")
            sSql.Append(miValidity).Append(", ")
            sSql.Append(clsFunctions.GetQuote(mdtBillDate, False)).Append(", ")
            sSql.Append(miBillNo).Append(", ")
            sSql.Append(mdTransactionArea).Append(", ")
            sSql.Append(clsFunctions.GetQuote(mdtStatusDate, False)).Append(", ")
            sSql.Append(miDraftState).Append(", ")
            sSql.Append(miIsIntegrated).Append(", ")
            sSql.Append(miOfficeId).Append(", ")
            sSql.Append(miPOfficeId).Append(", ")
            sSql.Append(clsFunctions.GetQuote(mdtSubmittedON, False)).Append(") ")

            ' The value AddData returns becomes LeafID. CreateMessageFlow and CreateAttachments
            ' read LeafID, so they must run after this line.
            LeafID = clsDataAccessFunctions.AddData(sSql.ToString, "Message", "DataSource")
            CreateMessageFlow()
            CreateAttachments()
            ' Flags and saves the thread's start message on every insert, not only when the thread
            ' was created above.
            Thread.StartMessageChanged = True
            Thread.UpdateWithNoTransaction()
        Catch ex As Exception
            ' Re-raises through the Err object with the original error number, so that
            ' CreateMessage's handler logs and propagates it.
            Err.Raise(Err.Number)
        End Try
    End Sub
    ''' <summary>
    ''' Writes this message's values into the Current version of MessageRow and compares each
    ''' tracked column with its Original version from GetRowForHistory. A history row is inserted
    ''' only if Remarks, State, CategoryId, Resolved or OriginatorActive differ. Unchanged columns
    ''' are stored as NULL.
    ''' </summary>
    Private Sub CreateMessageHistory()
        If Not MessageRow Is Nothing Then
            MessageRow("MsgId") = LeafID
            MessageRow("ActionDate") = Today
            MessageRow("ActionByClsId") = 0
            MessageRow("ActionBySubClsId") = 0
            MessageRow("ActionById") = 0
            ' ActionType 1 marks an update entry; the snapshot row built by GetRowForHistory holds
            ' 0, and ActionType is not part of the comparison.
            MessageRow("ActionType") = 1
            MessageRow("Remarks") = MsgBody
            MessageRow("State") = State

            MessageRow("CategoryId") = CategoryId
            MessageRow("Resolved") = Resolved
            MessageRow("OriginatorActive") = OriginatorActive
            Dim ChangedRemark As Boolean = (MessageRow("Remarks", DataRowVersion.Original) <> MessageRow("Remarks", DataRowVersion.Current))
            Dim ChangedState As Boolean = (MessageRow("State", DataRowVersion.Original) <> MessageRow("State", DataRowVersion.Current))
            ' A DBNull category counts as 0 on both sides, so moving between NULL and 0 is not
            ' treated as a change.
            Dim ChgCategory As Boolean = (IIf(IsDBNull(MessageRow("CategoryId", DataRowVersion.Original)), 0, MessageRow("CategoryId", DataRowVersion.Original))) <> (IIf(IsDBNull(MessageRow("CategoryId", DataRowVersion.Current)), 0, MessageRow("CategoryId", DataRowVersion.Current)))
            Dim ChgRes As Boolean = (MessageRow("Resolved", DataRowVersion.Original) <> MessageRow("Resolved", DataRowVersion.Current))
            Dim ChgOrg As Boolean = (MessageRow("OriginatorActive", DataRowVersion.Original) <> MessageRow("OriginatorActive", DataRowVersion.Current))

            ' Example: if only State went from 1 to 3, the inserted row has State 3 and NULL for
            ' Remarks, CategoryId, Resolved and OriginatorActive.
            If ChangedRemark Or ChangedState Or ChgCategory Or ChgRes Or ChgOrg Then
                Dim sSql As String
                sSql = "INSERT INTO Message_History " & _
                "(MsgId,ActionDate,ActionByClsId,ActionBySubClsId,ActionById,ActionType, Remarks,State,CategoryId,Resolved,OriginatorActive) VALUES (" & LeafID & ", " & _
                clsFunctions.GetQuote(MessageRow("ActionDate")) & ", " & 0 & ", " & 0 & ", " & 0 & ", " & _
                MessageRow("ActionType") & ", " & _
                IIf(ChangedRemark, clsFunctions.GetQuote(MessageRow("Remarks", DataRowVersion.Current)), "NULL") & ", " & _
                IIf(ChangedState, MessageRow("State", DataRowVersion.Current), "NULL") & ", " & _
                IIf(ChgCategory, MessageRow("CategoryId", DataRowVersion.Current), "NULL") & ", " & _
                IIf(ChgRes, MessageRow("Resolved", DataRowVersion.Current), "NULL") & ", " & _
                IIf(ChgOrg, MessageRow("OriginatorActive", DataRowVersion.Current), "NULL") & " ) "

                clsDataAccessFunctions.AddData(sSql, "Message_History", "DataSource")
            End If
        End If
    End Sub


    Protected Function CreateMessage() As Message
        Try
            ' Opens the shared transaction through clsMsgCommon before the insert chain, so the
            ' thread, message, flows and attachments are written under it.
            clsMsgCommon.BeginTransaction()

            CreateMsgWithNoTransaction()
            ' Returns this same instance, now carrying the LeafID assigned by the insert.
            Return Me
        Catch Ex As Exception
            clsFunctions.ErrorLog(Today, "Message", "Message", "CreateMessage", Ex.Message)
            ' Logs first, then re-raises with the original number, source and description so the
            ' caller still sees the failure.
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally

        End Try
    End Function

    '
    ' Update Message 
    ' --------------
    '

    Public Overridable Sub Update()
        ' Runs the row update inside the shared transaction and then records history. History is
        ' written only when GetRowForHistory has attached a snapshot row to this message.
        Try
            clsMsgCommon.BeginTransaction()

            UpdateMsgWithNoTransaction()

            If Not MessageRow Is Nothing Then
                CreateMessageHistory()
                ' AcceptChanges makes the values just saved the new Original version, so the next
                ' Update compares against this state rather than the first snapshot.
                MessageRow.AcceptChanges()
            End If
        Catch Ex As Exception
            clsFunctions.ErrorLog(Today, "Message", "Message", "CreateMessage", Ex.Message)
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally

        End Try
    End Sub

    '       Update With No Transaction
    '       %%%%%%%%%%%%%%%%%%%%%%%%%
    Protected Sub UpdateMsgWithNoTransaction()
        Try
            Dim sSql As New StringBuilder
            ' LastModified is set by the database server's GetDate(), while the insert path uses
            ' the client clock through Now. LastAccessed is written on every update.
            sSql.Append("UPDATE Message SET ") _
               .Append(" LastAccessed=").Append(clsFunctions.GetQuote(LastAccessed, False)).Append(", ") _
               .Append(" LastModified = GetDate(),")
            ' The thread's subject is kept in step with the message: the thread is updated in the
            ' same call before the message row is sent.
            If ThreadChanged Then
                sSql.Append("ThreadId = " & Thread.LeafId).Append(", ")
                sSql.Append("Subject = ").Append(clsFunctions.GetQuote(Subject, False)).Append(", ")
                Thread.Subject = Subject
                Thread.SubjectChanged = True
                Thread.UpdateWithNoTransaction()
            End If


            If AlarmSentChanged Then
                sSql.Append(" AlarmSent=").Append(AlarmSent).Append(", ")
            End If
            If RatingChanged Then
                sSql.Append("Rating = ").Append(Rating).Append(", ")
            End If
            ' CategoryId is written on every update, as 0 when no category is set.
            If Not mlCategoryId = 0 Then
                sSql.Append(" CategoryId = ").Append(mlCategoryId).Append(", ")
            Else
                sSql.Append(" CategoryId = 0, ")
            End If
            If MessageManagementChanged Then
                If Not MsgSource Is Nothing Then
                    sSql.Append("MsgSrcClsId=").Append(MsgSource.ClassId).Append(", ").Append("MsgSrcId=").Append(MsgSource.LeafId).Append(", ")
                Else
                    sSql.Append("MsgSrcClsId=" & MsgSrcClsId).Append(", MsgSrcId=").Append(MsgSrcId).Append(", ")
                End If
                If MsgSrcPostId > 0 Then
                    sSql.Append("MsgSrcPostId = " & MsgSrcPostId & ", ")
                Else
                    sSql.Append("MsgSrcPostId = " & "NULL, ")
                End If
                ' The PreviousMessage getter loads lazily. For a saved message whose stored
                ' PrevMsgId finds no row, GetMessageById returns an object that keeps LeafID 0, so
                ' 0 is written back.
                If Not PreviousMessage Is Nothing Then
                    sSql.Append("PrevMsgId = ").Append(PreviousMessage.LeafID).Append(", ")
                Else
                    sSql.Append("PrevMsgId =0, ")
                End If
                sSql.Append("MsgPriority=").Append(Priority).Append(", ")
                sSql.Append(" Resolved = ").Append(clsMsgCommon.GetBoolVal(Resolved)).Append(", ")
                sSql.Append("OriginatorActive = ").Append(OriginatorActive).Append(", ")

                sSql.Append(" MsgMedium = ").Append(clsFunctions.GetQuote(MessageMedium, False)).Append(", ")
                sSql.Append(" State = ").Append(State).Append(", ")
                sSql.Append(" StatusReason = ").Append(StatusReason).Append(", ")
                sSql.Append(" StartDate = ").Append(clsFunctions.GetQuote(mdtStartDate, False)).Append(", ")
                sSql.Append(" StateChngeByPostId = ").Append(miStateChngeByPostId).Append(", ")
                sSql.Append(" BillStatus = ").Append(miBillStatus).Append(", ")
                sSql.Append(" MessageMode = ").Append(miMessageMode).Append(", ")
                sSql.Append(" MessageNo = ").Append(clsFunctions.GetQuote(msMessageNo, False)).Append(", ")
                sSql.Append(" Validity = ").Append(miValidity).Append(", ")
                sSql.Append(" BillDate = ").Append(clsFunctions.GetQuote(mdtBillDate, False)).Append(", ")
                sSql.Append(" BillNo = ").Append(miBillNo).Append(", ")
                sSql.Append(" TransactionArea = ").Append(mdTransactionArea).Append(", ")
                sSql.Append(" StatusDate = ").Append(clsFunctions.GetQuote(mdtStatusDate, False)).Append(", ")
                sSql.Append(" DraftState = ").Append(miDraftState).Append(", ")
                sSql.Append(" IsIntegrated = ").Append(miIsIntegrated).Append(", ")
                sSql.Append(" OfficeId = ").Append(miOfficeId).Append(", ")
                sSql.Append(" POfficeId = ").Append(miPOfficeId).Append(", ")
                sSql.Append(" SubmittedON = ").Append(clsFunctions.GetQuote(mdtSubmittedON, False)).Append(", ")
            End If
            ' MessageBody is rewritten only when MsgBodyChanged is True, so edits to MsgBody alone
            ' are not saved.
            If MsgBodyChanged Then
                sSql.Append("MessageBody = ").Append(clsFunctions.GetQuote(MsgBody, False)).Append(", ")
            End If


            ' This column is always appended last, without a trailing comma, which is why every
            ' optional fragment above ends with ", ".
            sSql.Append(" LastAttachOrder = ").Append(LastAttachOrder)

            sSql.Append(" WHERE MsgId=").Append(LeafID)

            ' The WHERE clause keys on LeafID, so the message must already have been loaded or
            ' created for this to touch a row.
            clsDataAccessFunctions.UpdateData(sSql.ToString, "DataSource")

            ' After the row is saved, only new children are persisted: flows with FlowId 0 and
            ' attachments with MsgId 0.
            UpdateMessageFlow()
            UpdateAttachments()

        Catch ex As Exception
            Err.Raise(Err.Number)
        End Try
    End Sub

    '
    ' Delete Message 
    ' ---------------
    '

    ' Calls DeleteMsgWithNoTransaction
    Public Overridable Sub Delete()
        ' Inside one transaction, deletes each flow through its own DeleteFlow. After that it
        ' removes the attachments, the message row and, if it is now empty, the thread.
        Try
            clsMsgCommon.BeginTransaction()

            Dim lFlow As CSWorkFlow.VMsgFlow
            ' Reading MessageFlows loads the flows from the database when they are not cached yet,
            ' so flows that were never loaded are still deleted.
            For Each lFlow In Me.MessageFlows
                lFlow.DeleteFlow()
            Next
            DeleteMsgWithNoTransaction()
        Catch Ex As Exception
            clsFunctions.ErrorLog(Today, "Message", "Message", "Delete", Ex.Message)
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Finally

        End Try
    End Sub

    '
    ' Delete Message without Transaction
    ' ----------------------------------
    '
    Protected Sub DeleteMsgWithNoTransaction()

        'Delete attachments for that message
        DeleteAttachments()
        Dim lThread As VThread = Thread ' read while the message row still names its thread
        Dim sSql As String = "DELETE FROM Message WHERE MsgId = " & Convert.ToString(LeafID)
        ' Attachments are deleted before the message row, and the thread check runs after it, so
        ' the message being deleted is not counted.
        clsDataAccessFunctions.DeleteData(sSql, "DataSource")

        ' DeleteMyThread reads Thread again and gets the object cached in mThread by the read
        ' above. A fresh lookup against the deleted row would find nothing and skip the thread.
        DeleteMyThread()

    End Sub

#End Region
#Region "dynamic attributes"
    Public Property LastModified() As Date
        Get
            Return mdtLastModified
        End Get
        Set(ByVal Value As Date)
            mdtLastModified = Value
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
    Public Property CreateThread() As Boolean
        Get
            Return mbCreateThread
        End Get
        Set(ByVal Value As Boolean)
            mbCreateThread = Value
        End Set
    End Property

    Public Property LastAttachOrder() As Integer
        Get
            Return miLastAttachOrder
        End Get
        Set(ByVal Value As Integer)
            miLastAttachOrder = Value
        End Set
    End Property
    Public Property StatusReason() As Short
        Get
            Return iStatusReason
        End Get
        Set(ByVal Value As Short)
            iStatusReason = Value
        End Set
    End Property
    Public Property PhaseID() As Short
        Get
            Return iPhaseID
        End Get
        Set(ByVal Value As Short)
            iPhaseID = Value
        End Set
    End Property
    Public Property CurrentDesignation() As Integer
        Get
            Return iCurrentDesignation
        End Get
        Set(ByVal Value As Integer)
            iCurrentDesignation = Value
        End Set
    End Property
    Public Property StateChngeByPostId() As Integer
        Get
            Return miStateChngeByPostId
        End Get
        Set(ByVal Value As Integer)
            miStateChngeByPostId = Value
        End Set
    End Property
    Public Property MessageMode() As enMessageMode
        Get
            Return miMessageMode
        End Get
        Set(ByVal Value As enMessageMode)
            miMessageMode = Value
        End Set
    End Property
    Public Property BillStatus() As enBillStatus
        Get
            Return miBillStatus
        End Get
        Set(ByVal Value As enBillStatus)
            miBillStatus = Value
        End Set
    End Property
    Public Property MessageNo() As String
        Get
            Return msMessageNo
        End Get
        Set(ByVal Value As String)
            msMessageNo = Value
        End Set
    End Property
    Public Property Validity() As Integer
        Get
            Return miValidity
        End Get
        Set(ByVal Value As Integer)
            miValidity = Value
        End Set
    End Property
    Public Property BillDate() As Date
        Get
            Return mdtBillDate
        End Get
        Set(ByVal Value As Date)
            mdtBillDate = Value
        End Set
    End Property
    Public Property BillNo() As Integer
        Get
            Return miBillNo
        End Get
        Set(ByVal Value As Integer)
            miBillNo = Value
        End Set
    End Property
    Public Property TransactionArea() As Double
        Get
            Return mdTransactionArea
        End Get
        Set(ByVal Value As Double)
            mdTransactionArea = Value
        End Set
    End Property

    Public Property StatusDate() As Date
        Get
            Return mdtStatusDate
        End Get
        Set(ByVal Value As Date)
            mdtStatusDate = Value
        End Set
    End Property
    Public Property IsIntegrated() As enIntegrated
        Get
            Return miIsIntegrated
        End Get
        Set(ByVal Value As enIntegrated)
            miIsIntegrated = Value
        End Set
    End Property
    Public Property OfficeId() As Integer
        Get
            Return miOfficeId
        End Get
        Set(ByVal Value As Integer)
            miOfficeId = Value
        End Set
    End Property
    Public Property POfficeId() As Integer
        Get
            Return miPOfficeId
        End Get
        Set(ByVal Value As Integer)
            miPOfficeId = Value
        End Set
    End Property
    Public Property SubmittedON() As Date
        Get
            Return mdtSubmittedON
        End Get
        Set(ByVal Value As Date)
            mdtSubmittedON = Value
        End Set
    End Property
    ''' <summary>
    ''' Lazy list of workflow flows. An unsaved message (LeafID 0) gets an empty list; otherwise
    ''' GetFlowOfMessage supplies it. The setter replaces the cache outright, and Create and Update
    ''' then save what it holds.
    ''' </summary>
    Public Property MessageFlows() As ArrayList
        Get
            If marrMessageFlows Is Nothing Then
                marrMessageFlows = New ArrayList
                If Not LeafID = 0 Then
                    marrMessageFlows = GetFlowOfMessage(LeafID)
                End If
            End If
            Return marrMessageFlows
        End Get
        Set(ByVal Value As ArrayList)
            marrMessageFlows = Value
        End Set
    End Property

    ''' <summary>
    ''' Lazy list of Attachment objects, loaded in AttachedOn order on first read. An unsaved
    ''' message gets an empty list that callers can fill before CreateMessage.
    ''' </summary>
    Public Property Attachments() As ArrayList
        Get
            If marrAttachments Is Nothing Then
                marrAttachments = New ArrayList
                If Not LeafID = 0 Then
                    Dim tblAttachments As DataTable
                    Dim sSql As String
                    sSql = "SELECT AttachID, MsgId, FlowId, Attachment, AttachSize, Extension, AttachedBy,AttachedOn, AttachedFileName, AttachOrder, Remarks, FolderName,VirtualPath,PrevAttachId,CMSPath FROM Message_Flow_Attachments WHERE MsgId = " & LeafID & "  ORDER BY AttachedOn ASC"
                    Dim i As Integer
                    Dim lAttach As Attachment
                    tblAttachments = clsDataAccessFunctions.GetData(sSql, "", Nothing, "DataSource").Tables(0)

                    For i = 0 To tblAttachments.Rows.Count - 1
                        lAttach = New Attachment
                        ' Only FlowId is mapped from DBNull to 0. Each other column is assigned as
                        ' read, so a NULL there raises an error during loading.
                        lAttach.FlowId = IIf(IsDBNull(tblAttachments.Rows(i)("FlowId")), 0, tblAttachments.Rows(i)("FlowId"))
                        lAttach.MsgId = tblAttachments.Rows(i)("MsgId")
                        lAttach.Attachment = tblAttachments.Rows(i)("Attachment")
                        lAttach.AttachSize = tblAttachments.Rows(i)("AttachSize")
                        lAttach.Extension = tblAttachments.Rows(i)("Extension")
                        lAttach.AttachedBy = tblAttachments.Rows(i)("AttachedBy")
                        lAttach.AttachedOn = tblAttachments.Rows(i)("AttachedOn")
                        lAttach.AttachedFileName = tblAttachments.Rows(i)("AttachedFileName")
                        lAttach.AttachOrder = tblAttachments.Rows(i)("AttachOrder")
                        lAttach.AttachID = tblAttachments.Rows(i)("AttachID")
                        lAttach.Remarks = tblAttachments.Rows(i)("Remarks")
                        lAttach.FolderName = tblAttachments.Rows(i)("FolderName")
                        lAttach.VirtualPath = tblAttachments.Rows(i)("VirtualPath")
                        lAttach.PrevAttachId = tblAttachments.Rows(i)("PrevAttachId")
                        lAttach.CMSPath = tblAttachments.Rows(i)("CMSPath")
                        marrAttachments.Add(lAttach)
                    Next

                End If
            End If
            Return marrAttachments
        End Get
        Set(ByVal Value As ArrayList)
            marrAttachments = Value
        End Set
    End Property
    Public Property DraftState() As Integer
        Get
            Return miDraftState
        End Get
        Set(ByVal value As Integer)
            miDraftState = value
        End Set
    End Property

#End Region
#Region "Message Mehtod Using Datarow"
    ''' <summary>
    ''' Copies one Message row, shaped by IniSql, into this instance. ClassID and SubClassID are not
    ''' selected by IniSql, so they keep their current values.
    ''' </summary>
    Protected Sub Init_Msg(ByVal payRow As DataRow)
        ' With Resume Next, any assignment that fails, for example on a NULL or missing column, is
        ' skipped and that member keeps its previous value. The rest of the row still loads.
        On Error Resume Next
        With Me
            .TypeID = payRow("MsgTypId")
            .SubTypeID = payRow("MsgSubTypId")
            .Subject = payRow("Subject")
            .State = payRow("State")
            .Rating = payRow("Rating")
            .MessageMedium = payRow("MsgMedium")
            .Priority = payRow("MsgPriority")
            .CreationDate = payRow("MsgCreateDt")
            .Resolved = payRow("Resolved")
            .OriginatorActive = payRow("OriginatorActive")
            .AlarmSent = payRow("AlarmSent")
            .MsgBody = payRow("MessageBody")
            .CategoryId = payRow("CategoryId")
            .LeafID = payRow("MsgId")
            .PrvMsgId = payRow("PrevMsgId")
            .MsgSrcClsId = payRow("MsgSrcClsId")
            .MsgSrcId = payRow("MsgSrcId")
            ' IniSql selects isNull(MsgSrcPostId,0), so a NULL post id arrives here as 0.
            .MsgSrcPostId = payRow("MsgSrcPostId")

            .LastAccessed = payRow("LastAccessed")
            .LastAttachOrder = payRow("LastAttachOrder")
            .StatusReason = payRow("StatusReason")
            .PhaseID = payRow("PhaseID")
            ' The CurrentDesignationID column loads into the CurrentDesignation property, not the
            ' public CurrentDesignationID field that UpdateCurrentDesignationID writes.
            .CurrentDesignation = payRow("CurrentDesignationID")
            .StartDate = payRow("StartDate")
            .StateChngeByPostId = payRow("StateChngeByPostId")
            .BillStatus = payRow("BillStatus")
            .LastModified = payRow("LastModified")
            .MessageMode = payRow("MessageMode")
            .MessageNo = payRow("MessageNo")
            .Validity = payRow("Validity")
            .BillDate = payRow("BillDate")
            .BillNo = payRow("BillNo")
            .TransactionArea = payRow("TransactionArea")
            .StatusDate = payRow("StatusDate")
            .DraftState = payRow("DraftState")
            .IsIntegrated = payRow("IsIntegrated")
            .POfficeId = payRow("POfficeId")
            .OfficeId = payRow("OfficeId")
            .SubmittedON = payRow("SubmittedON")
        End With

    End Sub
#End Region
#Region "ActivateDeActivate"

    ''' <summary>
    ''' Soft delete. When the caller is the source originator, OriginatorActive becomes 2. In every
    ''' case the management flag is set and Update saves the full management block in its own
    ''' transaction.
    ''' </summary>
    Public Sub MarkDelete(ByVal SourceOriginator As Boolean)

        ' Mark Delete in Message table
        ' -----------------------------
        If SourceOriginator Then
            OriginatorActive = 2
        Else
            OriginatorActive = OriginatorActive
        End If
        MessageManagementChanged = True
        Update()
    End Sub

    ''' <summary>
    ''' Reverses MarkDelete for the originator by setting OriginatorActive back to 1, then saves
    ''' through Update in the same way.
    ''' </summary>
    Public Sub MarkRecover(ByVal SourceOriginator As Boolean)

        ' Remove Delete flag of Message
        ' -----------------------------
        If SourceOriginator Then
            OriginatorActive = 1
        End If
        MessageManagementChanged = True

        Update()
    End Sub
#End Region
#Region "Other Private"
    ''' <summary>
    ''' Stamps the new LeafID on every flow in MessageFlows and creates it. If no list was assigned
    ''' before saving, the getter loads it using the new LeafID.
    ''' </summary>
    Private Function CreateMessageFlow()
        Dim lFlow As CSWorkFlow.VMsgFlow
        For Each lFlow In Me.MessageFlows
            lFlow.MsgId = Me.LeafID
            lFlow.Create()
        Next
    End Function
    ''' <summary>
    ''' On update, a FlowId of 0 marks a flow that has not been saved yet. Flows that already have
    ''' an id are left as they are.
    ''' </summary>
    Private Function UpdateMessageFlow()
        Dim lFlow As CSWorkFlow.VMsgFlow
        For Each lFlow In Me.MessageFlows
            If lFlow.FlowId = 0 Then
                lFlow.MsgId = Me.LeafID
                lFlow.Create()
            End If
        Next
    End Function
    ''' <summary>
    ''' Creates every listed attachment under the new LeafID and stores the item back in the same
    ''' slot after Create.
    ''' </summary>
    Private Function CreateAttachments()
        Dim lAttachment As Attachment
        For i As Integer = 0 To Me.Attachments.Count - 1
            lAttachment = Me.Attachments(i)
            lAttachment.MsgId = LeafID
            lAttachment.Create()
            Me.Attachments(i) = lAttachment
        Next
    End Function
    ''' <summary>
    ''' On update, an attachment with MsgId 0 is treated as new and created under this message. The
    ''' others are left untouched.
    ''' </summary>
    Private Function UpdateAttachments()
        Dim lAttachment As Attachment
        For i As Integer = 0 To Me.Attachments.Count - 1
            lAttachment = Me.Attachments(i)
            If lAttachment.MsgId = 0 Then
                lAttachment.MsgId = LeafID
                lAttachment.Create()
                Me.Attachments(i) = lAttachment
            End If
        Next
    End Function

    ''' <summary>
    ''' Removes every attachment row of this message in one statement, regardless of flow.
    ''' </summary>
    Private Function DeleteAttachments()
        Dim sSql As String = "DELETE FROM Message_Flow_Attachments WHERE MsgId = " & LeafID
        clsDataAccessFunctions.DeleteData(sSql, "DataSource")

    End Function
    '
    ' Get Row for messages history
    ' ============================
    '
    Protected Function GetRowForHistory(ByVal pyMsg As Message) As DataRow
        ' Builds a one-row table whose columns match Message_History, fills it from pyMsg and
        ' hangs it on pyMsg.MessageRow. AcceptChanges then makes these values the Original version
        ' that CreateMessageHistory later compares against.
        Dim HistTable As New DataTable
        Dim pyRow As DataRow

        Try
            With HistTable
                .Columns.Add(New DataColumn("MsgId", Type.GetType("System.Int32")))
                .Columns.Add(New DataColumn("ActionDate", Type.GetType("System.DateTime")))
                .Columns.Add(New DataColumn("ActionByClsId", Type.GetType("System.Byte")))
                .Columns.Add(New DataColumn("ActionBySubClsId", Type.GetType("System.Byte")))
                .Columns.Add(New DataColumn("ActionById", Type.GetType("System.Int32")))
                .Columns.Add(New DataColumn("ActionType", Type.GetType("System.Byte")))
                .Columns.Add(New DataColumn("Remarks", Type.GetType("System.String")))
                .Columns.Add(New DataColumn("State", Type.GetType("System.Byte")))
                .Columns.Add(New DataColumn("CategoryId", Type.GetType("System.Int32")))
                .Columns.Add(New DataColumn("Resolved", Type.GetType("System.Byte")))
                .Columns.Add(New DataColumn("OriginatorActive", Type.GetType("System.Byte")))
            End With

            pyRow = HistTable.NewRow
            pyRow.BeginEdit()

            pyRow("MsgId") = pyMsg.LeafID
            pyRow("ActionDate") = Today
            pyRow("ActionByClsId") = 0
            pyRow("ActionBySubClsId") = 0
            pyRow("ActionById") = 0
            pyRow("ActionType") = 0
            pyRow("Remarks") = pyMsg.MsgBody
            pyRow("State") = pyMsg.State

            pyRow("CategoryId") = pyMsg.CategoryId
            pyRow("Resolved") = pyMsg.Resolved
            pyRow("OriginatorActive") = pyMsg.OriginatorActive

            pyRow.EndEdit()
            pyMsg.MessageRow = pyRow

            HistTable.Rows.Add(pyRow)
            pyRow.AcceptChanges()

            GetRowForHistory = pyRow

        Catch ex As Exception
            ' On failure it returns whatever row exists so far, which is Nothing if the error came
            ' before NewRow.
            GetRowForHistory = pyRow

        End Try
    End Function
#End Region
#Region "Message Referance"
    ''' <summary>
    ''' Lazy link to the previous message. An unsaved message returns Nothing. Otherwise the stored
    ''' PrevMsgId is read and that message is loaded into a new Message instance.
    ''' </summary>
    Public Property PreviousMessage() As Message
        Get
            If mPreviousMessage Is Nothing Then
                If LeafID = 0 Then
                    Exit Property
                End If
                mPreviousMessage = New Message
                Dim iPrvMsgId As Integer
                Dim sSql As String
                Dim rsDataAccess As New DataTable
                sSql = "SELECT PrevMsgId FROM Message WHERE MsgId = " & Convert.ToString(LeafID)
                rsDataAccess = clsDataAccessFunctions.GetData(sSql, "", Nothing, "DataSource").Tables(0)
                With rsDataAccess
                    If Not .Rows.Count = 0 Then
                        iPrvMsgId = rsDataAccess.Rows(0)("PrevMsgId")
                        ' GetMessageById fills the instance it is called on and returns it, so
                        ' mPreviousMessage becomes that loaded object.
                        mPreviousMessage = mPreviousMessage.GetMessageById(iPrvMsgId)
                    End If
                End With
            End If
            PreviousMessage = mPreviousMessage
        End Get
        Set(ByVal Value As Message)
            mPreviousMessage = Value
        End Set

    End Property
    ''' <summary>
    ''' Lazy source lookup. It reads MsgSrcId from this message's row, finds the Person with that id
    ''' and builds an HRMS.Expert or HRMS.Consumer according to PersonSubClsID. Any other person
    ''' type leaves the source Nothing.
    ''' </summary>
    Public Property MsgSource() As Object
        Get
            '  Get Source of Message from Message and Person
            ' ----------------------------------------------
            Try
                If mMsgSource Is Nothing Then
                    Dim sSql As New StringBuilder
                    Dim lClsID As Integer
                    Dim lObjID As Integer
                    Dim lSubClsID As Integer
                    Dim DT As New DataTable

                    sSql.Append("SELECT MsgSrcClsId, MsgSrcId ").Append(" FROM Message ").Append(" WHERE MsgId = ").Append(LeafID)
                    DT = clsDataAccessFunctions.GetData(sSql.ToString, "", Nothing, "DataSource").Tables(0)
                    If Not DT.Rows.Count = 0 Then
                        sSql.Remove(0, sSql.Length)
                        ' Column 1 of the first query is MsgSrcId, the second selected column.
                        sSql.Append("SELECT PersonClsID, PersonSubClsID, PersonId ").Append(" FROM Person ").Append(" WHERE PersonId = ").Append(DT.Rows(0)(1))
                    End If

                    DT = clsDataAccessFunctions.GetData(sSql.ToString, "", Nothing, "DataSource").Tables(0)
                    With DT
                        If Not .Rows.Count = 0 Then
                            lClsID = DT.Rows(0)("PersonClsID")
                            lSubClsID = DT.Rows(0)("PersonSubClsID")
                            lObjID = DT.Rows(0)("PersonId")
                            If lSubClsID = HRMS.Person.PersonType.PT_EXPERT Then
                                Dim lExpert As New HRMS.Expert
                                mMsgSource = lExpert.GetExpertByID(lObjID, "DataSource")
                            End If
                            If lSubClsID = HRMS.Person.PersonType.PT_CONSUMER Then
                                Dim lConsumer As New HRMS.Consumer
                                mMsgSource = lConsumer.GetConsumerByID(lObjID)
                            End If
                        End If
                    End With

                End If
                ' A source that resolves to Nothing is not cached, so the next read repeats both
                ' queries.
                MsgSource = mMsgSource
            Catch ex As Exception
                ' Any failure in the lookup is swallowed, and the getter returns whatever
                ' mMsgSource holds.
                MsgSource = mMsgSource
            End Try

        End Get
        Set(ByVal Value As Object)
            mMsgSource = Value
        End Set
    End Property

#End Region
#End Region
#Region "Properties"
    Public Property ClassID() As Byte
        Get
            Return mbtClassId
        End Get
        Set(ByVal Value As Byte)
            mbtClassId = Value
        End Set
    End Property
    Public Property SubClassID() As Byte
        Get
            Return mbtSubClassID
        End Get
        Set(ByVal Value As Byte)
            mbtSubClassID = Value
        End Set
    End Property
    Public Property TypeID() As Byte
        Get
            Return mbtTypeID
        End Get
        Set(ByVal Value As Byte)
            mbtTypeID = Value
        End Set
    End Property
    Public Property SubTypeID() As Byte
        Get

            Return mbtSubTypeID
        End Get
        Set(ByVal Value As Byte)
            mbtSubTypeID = Value
        End Set
    End Property
    Public Property LeafID() As Integer
        Get
            Return miLeafID
        End Get
        Set(ByVal Value As Integer)
            miLeafID = Value
        End Set
    End Property
    ''' <summary>
    ''' Shared SELECT list for GetMessageObject, GetMessageObjects and the id constructor, which
    ''' append their own FROM and WHERE. The column aliases must match the names Init_Msg reads.
    ''' </summary>
    Private ReadOnly Property IniSql() As String
        Get
            Dim sSql As New StringBuilder
            sSql.Append("SELECT ").Append(" MsgId, ").Append(" ThreadId, Subject, State, AlarmSent, Rating, ").Append(" CategoryId, MsgSrcClsId, MsgSrcId, isNull(MsgSrcPostId,0) as MsgSrcPostId,").Append(" PrevMsgId, MsgMedium, ").Append(" MsgPriority, MsgCreateDt, ").Append(" Resolved, OriginatorActive, ").Append(" MessageBody,LastAccessed,LastAttachOrder,StatusReason, PhaseID, CurrentDesignationID, StartDate, StateChngeByPostId, BillStatus, LastModified, MessageMode, MessageNo, Validity, BillDate, BillNo, TransactionArea, StatusDate,DraftState, IsIntegrated, OfficeId, POfficeId, SubmittedON ")
            Return sSql.ToString
        End Get
    End Property
    ''' <summary>
    ''' Sets Resolved on every message in this message's thread, not only on this message. Reading
    ''' Thread may load the thread first.
    ''' </summary>
    Public Function ResolveThread(ByVal Reslv As Boolean)
        Const MESSAGE_DATA_SOURCE As String = "DataSource"
        Dim sSql As New StringBuilder

        sSql.Append("UPDATE Message SET Resolved=" & clsMsgCommon.GetBoolVal(Reslv)).Append(" WHERE ThreadId = ").Append(Thread.LeafId)
        clsDataAccessFunctions.UpdateData(sSql.ToString, MESSAGE_DATA_SOURCE)
    End Function
    ''' <summary>
    ''' Lazy thread. An unsaved message gets a new unsaved VThread, which CreateMsgWithNoTransaction
    ''' then creates. A saved message reads its ThreadId and loads the thread; if no row is found,
    ''' Nothing is returned.
    ''' </summary>
    Public Property Thread() As VThread
        Get

            If mThread Is Nothing Then
                If LeafID = 0 Then
                    mThread = New VThread
                Else
                    Dim lThreadID As Long
                    Dim sSql As String
                    Dim rsDataAccess As New DataTable
                    sSql = "SELECT ThreadId FROM Message  WHERE MsgId = " & Convert.ToString(LeafID)
                    rsDataAccess = clsDataAccessFunctions.GetData(sSql, "", Nothing, "DataSource").Tables(0)
                    With rsDataAccess
                        If Not .Rows.Count = 0 Then
                            lThreadID = rsDataAccess.Rows(0)("ThreadId")
                            Dim lThread As New VThread
                            mThread = lThread.GetThreadById(lThreadID)
                        End If
                    End With
                End If
            End If
            Return mThread
        End Get
        Set(ByVal Value As VThread)
            mThread = Value
        End Set
    End Property

    Public Property LastAccessed() As Date
        Get
            Return mdtLastAccessed
        End Get
        Set(ByVal Value As Date)
            mdtLastAccessed = Value
        End Set
    End Property

    Public Property Level() As Double
        Get
            Return mdLevel
        End Get
        Set(ByVal Value As Double)
            mdLevel = Value
        End Set
    End Property
#End Region

#Region "GetMsg"
    ''' <summary>
    ''' Fills and returns this instance rather than a new one. If no row matches, the object is
    ''' returned unchanged.
    ''' </summary>
    Public Function GetMessageById(ByVal piLeafId As Long) As Message
        Return GetMessageObject("MsgId=" & Convert.ToString(piLeafId))
    End Function

    '
    ' Retrieve Message object by condition
    ' ------------------------------------
    Private Function GetMessageObject(ByVal psCondition As String) As Message
        Dim sSql As New StringBuilder
        Dim rsDataAccess As New DataTable

        sSql.Append(IniSql).Append(" FROM Message  WHERE ").Append(psCondition)
        rsDataAccess = clsDataAccessFunctions.GetData(sSql.ToString, "", Nothing, "DataSource").Tables(0)

        With rsDataAccess
            If Not .Rows.Count = 0 Then
                Init_Msg(rsDataAccess.Rows(0))
            End If
        End With


        Return Me
    End Function

#End Region

#Region "GetMsgObject"

    ''' <summary>
    ''' Builds a separate Message for each matching row. Each one is keyed in the Collection by its
    ''' LeafID, converted to text, so key lookups need the id as a string, and an integer index
    ''' reads by position.
    ''' </summary>
    Public Function GetMessageObjects(ByVal psCondition As String) As Collection
        Dim pyColl As New Collection
        Dim sSql As New StringBuilder
        Dim rsDataAccess As New DataTable
        Dim pyRow As DataRow

        sSql.Append(IniSql).Append(" FROM Message WHERE ").Append(psCondition)
        rsDataAccess = clsDataAccessFunctions.GetData(sSql.ToString, "", Nothing, "DataSource").Tables(0)
        With rsDataAccess
            If Not .Rows.Count = 0 Then
                For Each pyRow In .Rows
                    Dim lMessage As New Message
                    lMessage.Init_Msg(pyRow)
                    pyColl.Add(lMessage, lMessage.LeafID)
                Next
            End If
        End With


        GetMessageObjects = pyColl

    End Function

#End Region

#Region "Delete Thread"
    ''' <summary>
    ''' The thread is deleted only once no Message row refers to it any more.
    ''' </summary>
    Private Sub DeleteMyThread()
        If Not Thread Is Nothing Then
            ' Delete Thread if it has no Messages
            ' -----------------------------------
            If GetCountOfMessagesInThread(Thread.LeafId) = 0 Then
                Thread.DeleteWithNoTransaction()
            End If
        End If
    End Sub

#End Region
#Region "GetCountOfMsg"

    ''' <summary>
    ''' Returns 0 when the count query yields no row.
    ''' </summary>
    Public Function GetCountOfMessagesInThread(ByVal plThreadID As Long) As Integer
        Dim sSql As New StringBuilder
        Dim rsDataAccess As New DataTable

        sSql.Append(" SELECT  Count(Message.MsgId)") _
            .Append(" FROM Message") _
            .Append(" Where ThreadId = ").Append(plThreadID)
        rsDataAccess = clsDataAccessFunctions.GetData(sSql.ToString, "", Nothing, "DataSource").Tables(0)

        If rsDataAccess.Rows.Count = 0 Then
            GetCountOfMessagesInThread = 0
        Else
            GetCountOfMessagesInThread = CInt(rsDataAccess.Rows(0)(0))
        End If
    End Function

#End Region
    Public Property CategoryId() As Long
        Get
            Return mlCategoryId
        End Get
        Set(ByVal Value As Long)
            mlCategoryId = Value
        End Set
    End Property
    ''' <summary>
    ''' Loaded once and cached. A CategoryId of 0 gives Nothing, and changing CategoryId after the
    ''' first read does not refresh the cached category.
    ''' </summary>
    Public ReadOnly Property Category() As CoServer.ObjectCategory
        Get
            If myCategory Is Nothing And Not mlCategoryId = 0 Then
                myCategory = New CoServer.ObjectCategory
                myCategory = myCategory.GetObjectCategoryByID(mlCategoryId)
            End If
            Return myCategory
        End Get
    End Property
#Region "New"
    ''' <summary>
    ''' Defaults for a new message: originator active, state UnderReview and creation time now.
    ''' </summary>
    Public Sub New()
        OriginatorActive = 1
        State = clsMsgCommon.MsgState.UnderReview
        CreationDate = Now()
    End Sub
    ''' <summary>
    ''' Loads by id through IniSql and Init_Msg. This constructor does not run the parameterless
    ''' defaults, so if no row matches, OriginatorActive, State and CreationDate keep their type
    ''' defaults.
    ''' </summary>
    Public Sub New(ByVal plMsgId As Long)
        Dim sSql As New StringBuilder

        Dim rsDataAccess As New DataTable

        sSql.Append(IniSql).Append(" FROM Message WHERE MsgId =").Append(plMsgId)
        rsDataAccess = clsDataAccessFunctions.GetData(sSql.ToString, "", Nothing, "DataSource").Tables(0)
        With rsDataAccess
            If Not .Rows.Count = 0 Then
                Init_Msg(rsDataAccess.Rows(0))
            End If
        End With

    End Sub
#End Region

#Region "Update Methods"
    ''' <summary>
    ''' Writes MsgSrcId to the row given by plMsgID, not LeafID. MsgSrcPostId is added only when it
    ''' is positive. Errors are logged and not re-raised.
    ''' </summary>
    Public Sub UpdateMsgSrcID(ByVal plMsgID As Long)
        Dim sSql As New StringBuilder(100)
        Try
            sSql.Append("UPDATE Message SET ").Append(" MsgSrcId = ").Append(MsgSrcId)
            If MsgSrcPostId > 0 Then
                sSql.Append(",MsgSrcPostId = ").Append(MsgSrcPostId).Append(" ")
            End If

            sSql.Append(" Where MsgId=").Append(plMsgID)
            clsDataAccessFunctions.UpdateData(sSql.ToString, "DataSource")

        Catch ex As Exception
            clsFunctions.ErrorLog(Today, "Message", "Message", "UpdateMsgSrcID", ex.Message)
        Finally
            sSql = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Writes the public CurrentDesignationID field to the given message. Errors are logged, not
    ''' re-raised.
    ''' </summary>
    Public Sub UpdateCurrentDesignationID(ByVal plMsgID As Long)
        Dim sSql As New StringBuilder(100)
        Try
            sSql.Append("UPDATE Message SET ").Append(" CurrentDesignationID = ").Append(CurrentDesignationID)

            sSql.Append(" Where MsgId=").Append(plMsgID)
            clsDataAccessFunctions.UpdateData(sSql.ToString, "DataSource")

        Catch ex As Exception
            clsFunctions.ErrorLog(Today, "Message", "Message", "UpdateMsgSrcID", ex.Message)
        Finally
            sSql = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Changes one attachment's AttachOrder by AttachID without touching the cached Attachments
    ''' list.
    ''' </summary>
    Public Function UpdateAttachOrderById(ByVal piAttachId As Integer, ByVal piAttachOrder As Short)
        Dim sSql As New StringBuilder

        sSql.Append("UPDATE Message_Flow_Attachments SET AttachOrder = ").Append(piAttachOrder).Append(" WHERE AttachID = ").Append(piAttachId)
        clsDataAccessFunctions.UpdateData(sSql.ToString, "DataSource")
    End Function
#End Region

#Region "Update"
    ''' <summary>
    ''' With the optional argument omitted, StatusReason is reset to 0. Errors are logged, not
    ''' re-raised.
    ''' </summary>
    Public Sub UpdateStatusReason(ByVal plMsgID As Long, Optional ByVal piStatusReason As Short = 0)
        Dim sSql As New StringBuilder(100)
        Try
            sSql.Append("UPDATE Message SET ").Append(" StatusReason = ").Append(piStatusReason)

            sSql.Append(" Where MsgId=").Append(plMsgID)
            clsDataAccessFunctions.UpdateData(sSql.ToString, "DataSource")

        Catch ex As Exception
            clsFunctions.ErrorLog(Today, "Message", "Message", "UpdateStatusReason", ex.Message)
        Finally
            sSql = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' With the optional argument omitted, PhaseID is reset to 0. Errors are logged, not re-raised.
    ''' </summary>
    Public Sub UpdatePhaseProgram(ByVal plMsgID As Long, Optional ByVal piPhase As Short = 0)
        Dim sSql As New StringBuilder(100)
        Try
            sSql.Append("UPDATE Message SET ").Append(" PhaseID = ").Append(piPhase)

            sSql.Append(" Where MsgId=").Append(plMsgID)
            clsDataAccessFunctions.UpdateData(sSql.ToString, "DataSource")

        Catch ex As Exception
            clsFunctions.ErrorLog(Today, "Message", "Message", "UpdatePhaseProgram", ex.Message)
        Finally
            sSql = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Changes the target of every Message_Flow_Target row matching both the message and the flow.
    ''' </summary>
    Public Sub UpdateTargetPostID(ByVal plMsgID As Long, ByVal plFlowID As Long, ByVal plTargetID As Long, ByVal plTargetPostID As Long)
        Dim sSql As String

        Try
            sSql = "UPDATE Message_Flow_Target SET "

            sSql = sSql & "TargetID = " & plTargetID & ", "
            sSql = sSql & "TargetPostID = " & plTargetPostID
            sSql = sSql & " Where MsgID=" & plMsgID & " And FlowID=" & plFlowID

            clsDataAccessFunctions.UpdateData(sSql, "DataSource")

        Catch ex As Exception
            clsFunctions.ErrorLog(Today, "Message", "Message", "UpdateTargetPostID", ex.Message)
        Finally
            sSql = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' For one proposal, returns the target person rows of the highest FlowID of the linked
    ''' message, with their designation names. Single quotes in both arguments are doubled before
    ''' being placed in the SQL. On failure it logs and returns Nothing.
    ''' </summary>
    Public Shared Function GetProposalwithWhom(ByVal psTempNo As String, ByVal psProposalUniqueNo As String) As DataSet
        Dim sSql As String
        Try
            sSql = " Select P.PersonID, P.Name, PersonSubclsId, P.DesignId, BP.TempNo, BP.BCPNO, BP.ArchitectTypeName, BP.ArchitectID, " & _
                    " BP.ProposalID, BP.DOCID, Dsg.DesignationName From " & clsFunctions.GetDatabaseName("TCDataSource") & "." & clsDataAccessFunctions.DBUser & _
                    " ELLANO_TemplateProposals BP  Inner Join Message Msg On Msg.MsgID=BP.DOCID" & _
                    " Inner Join Message_Flow MF On MF.MsgID=Msg.MsgID Inner Join Message_Flow_Target MFT On MFT.FLOWID=MF.FLOWID" & _
                    " Inner Join Person P On P.PersonID=MFT.TargetID Inner Join Designation Dsg On Dsg.DesignationId=P.DesignId " & _
                    " Where BP.TempNo='" & Replace(psTempNo, "'", "''") & "' And BP.PropUniqueID ='" & Replace(psProposalUniqueNo, "'", "''") & "' And  MFT.FLOWID IN ( select Top 1 (FlowID)" & _
                    " From Message_Flow_Target MT  Where MT.MSGID=Msg.MSGID Order By FlowID DESC) "

            GetProposalwithWhom = clsDataAccessFunctions.GetData(sSql, "", Nothing, "DataSource")

        Catch ex As Exception
            clsFunctions.ErrorLog(Today, "CSMsgFlow", "Message", "GetProposalwithWhom", ex.Message)
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Single-column write to the row given by plMsgID. Errors are logged, not re-raised, and the
    ''' in-memory BillStatus is not changed.
    ''' </summary>
    Public Sub UpdateBillStatus(ByVal plMsgID As Long, ByVal piBillStatus As Short)
        Dim sSql As New StringBuilder(100)
        Try
            sSql.Append("UPDATE Message SET ").Append(" BillStatus = ").Append(piBillStatus)

            sSql.Append(" Where MsgId=").Append(plMsgID)
            clsDataAccessFunctions.UpdateData(sSql.ToString, "DataSource")

        Catch ex As Exception
            clsFunctions.ErrorLog(Today, "Message", "Message", "UpdateBillStatus", ex.Message)
        Finally
            sSql = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Single-column write to the row given by plMsgID. Errors are logged, not re-raised, and the
    ''' in-memory MessageMode is not changed.
    ''' </summary>
    Public Sub UpdateMesssageMode(ByVal plMsgID As Long, ByVal piMsgMode As Short)
        Dim sSql As New StringBuilder(100)
        Try
            sSql.Append("UPDATE Message SET ").Append(" MessageMode = ").Append(piMsgMode)

            sSql.Append(" Where MsgId=").Append(plMsgID)
            clsDataAccessFunctions.UpdateData(sSql.ToString, "DataSource")

        Catch ex As Exception
            clsFunctions.ErrorLog(Today, "Message", "Message", "UpdateMesssageMode", ex.Message)
        Finally
            sSql = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Single-column write to the row given by plMsgID. Errors are logged, not re-raised, and the
    ''' in-memory IsIntegrated is not changed.
    ''' </summary>
    Public Sub UpdateIntegratedStatus(ByVal plMsgID As Long, ByVal piIsIntegrated As enIntegrated)
        Dim sSql As New StringBuilder(100)
        Try
            sSql.Append("UPDATE Message SET ").Append(" IsIntegrated = ").Append(piIsIntegrated)

            sSql.Append(" Where MsgId=").Append(plMsgID)
            clsDataAccessFunctions.UpdateData(sSql.ToString, "DataSource")

        Catch ex As Exception
            clsFunctions.ErrorLog(Today, "Message", "Message", "UpdateMesssageMode", ex.Message)
        Finally
            sSql = Nothing
        End Try
    End Sub
#End Region
End Class
