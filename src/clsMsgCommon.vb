' Holds shared message status codes and transaction helpers, plus a structure that mirrors one row
' of Message_Flow_Attachments and sends SQL text through the imported data access helpers using
' the connection name "DataSource". The caller fills the Attachment fields and calls Create to
' insert them, or calls a single-column update method for a given AttachID. Each update method
' runs in its own begin/commit pair, and on an exception it rolls back and logs. The count and max
' queries read the first row of the first table of the returned DataSet. clsMsgCommon's
' transaction functions copy their outcome into the shared flag mbIsTransactionOn.
Option Explicit On

Imports RALNETEC.DataAccess.clsDataAccessFunctions
Imports RALNETEC.DataAccess.clsFunctions

Public Class clsMsgCommon
    Public Const TCDataSource As String = "TCDataSource"
    
    ''' <summary>
    ''' The values are not contiguous: 7 and 13 through 49 are unassigned. Code that converts
    ''' integers to this enum must not assume a dense range.
    ''' </summary>
    Public Enum MsgState
        UnderReview = 1
        Shortfall = 2
        Approved = 3
        Revoke = 4
        ShowCause = 5
        DraftApproval = 6
        Withdraw = 8
        IsPermanentRejected = 9
        Closed = 10
        OnHold = 11
        Deleted = 12
        SubmissionPending = 50
    End Enum


    Public Enum MsgType
        UnClassified = 0
        Query = 1
        Comment = 2
        Document = 3
        Mail = 4
        Alarm = 5
        Action = 6
        Bug = 7
        Anamoly = 8
        Minute = 9
        FeatureRequest = 10
    End Enum

    ''' <summary>
    ''' Normal is zero, so a variable of this type that has not been assigned reads as Normal.
    ''' </summary>
    Public Enum DataStatus
        Normal = 0
        NEWENTRY = 1
        EDITED = 2
        REMOVED = 3
    End Enum

    ''' <summary>
    ''' Each medium is a distinct power of two, so several can be combined with Or and tested with
    ''' And. For example, PHONE Or EMAIL gives 17, and 17 And FAX gives 0.
    ''' </summary>
    Public Enum Message_Mediums
        NONE = 0
        PHONE = 1
        IN_PERSON = 2
        FAX = 4
        COURIER = 8
        EMAIL = 16
        OTHER = 32
    End Enum

    ''' <summary>
    ''' Returns what BeginTrans reports and also stores it in the shared flag, so later Commit or
    ''' RollBack calls can pass that flag back in.
    ''' </summary>
    Public Shared Function BeginTransaction() As Boolean
        mbIsTransactionOn = BeginTrans("DataSource")
        Return mbIsTransactionOn
    End Function

    ''' <summary>
    ''' pbIsBegin is ByRef, so whatever CommitTrans leaves in it is copied to the shared flag. The
    ''' function has no return type and is used only for its side effects.
    ''' </summary>
    Public Shared Function CommitTransaction(ByRef pbIsBegin As Boolean)
        CommitTrans(pbIsBegin, "DataSource")
        mbIsTransactionOn = pbIsBegin
    End Function

    ''' <summary>
    ''' Mirrors CommitTransaction: the state of pbIsBegin after RollBackTrans becomes the shared
    ''' flag.
    ''' </summary>
    Public Shared Function RollBackTransaction(ByRef pbIsBegin As Boolean)
        RollBackTrans(pbIsBegin, "DataSource")
        mbIsTransactionOn = pbIsBegin
    End Function
    ''' <summary>
    ''' Turns a Boolean into the text "1" or "0" so it can be concatenated into SQL, in the same way
    ''' the integer fields are below.
    ''' </summary>
    Public Shared Function GetBoolVal(ByVal BoolVal As Boolean) As String
        If BoolVal = True Then
            GetBoolVal = "1"
        Else
            GetBoolVal = "0"
        End If
    End Function

End Class

''' <summary>
''' A value type, so assigning it copies every field. Methods such as UpdateRemarks read the fields
''' of the copy they are called on.
''' </summary>
Public Structure Attachment

    Public AttachID As Integer
    ''' <summary>
    ''' Friend, so only code in the same assembly can set the message id that Create writes.
    ''' </summary>
    Friend MsgId As Integer
    Public FlowId As Integer
    Public Attachment As String
    Public AttachSize As Double
    Public Extension As String
    Public AttachedBy As Long
    Public AttachedOn As DateTime
    Public AttachOrder As Short
    Public AttachedFileName As String
    Public Remarks As String
    Public FolderName As String
    ''' <summary>
    ''' Short flag written by Create and UpdateUploadedByAutoDCRFlag and matched by
    ''' CheckUploadedByAutoDCR.
    ''' </summary>
    Public IsUploadedByAutoDCR As Short
    Public VirtualPath As String
    Public PrevAttachId As Integer
    Public CMSPath As String
    Public Version As Integer
    Public Enum enDocCategory
        Submission = 1
        Approved_Sanctioned = 2
        Suggested = 3
    End Enum
    ''' <summary>
    ''' Stored as Integer rather than enDocCategory, so a category is assigned as its number;
    ''' Approved_Sanctioned, for example, is 2.
    ''' </summary>
    Public DocCategory As Integer

    ''' <summary>
    ''' Inserts one row from the current field values. AttachID is not in the column list, so the
    ''' database assigns it. Unlike the update methods, this one opens no transaction and catches
    ''' nothing, so a failure reaches the caller.
    ''' </summary>
    Public Sub Create()
        Dim sSQL As String

        ' A FlowId of 0 is written as NULL rather than 0. AttachSize uses the invariant culture so
        ' 1.5 is always written as "1.5"; under a culture with a decimal comma it would appear as
        ' "1,5", which would split into two values in the list.
        sSQL = "INSERT INTO Message_Flow_Attachments " & _
            "(MsgId,FlowId,Attachment,AttachSize,Extension, " & _
            " AttachedBy, AttachedOn, AttachedFileName,AttachOrder,Remarks, FolderName, " & _
            " IsUploadedByAutoDCR, VirtualPath,PrevAttachId, CMSPath,Version,DocCategory " & _
            ") VALUES (" & MsgId & ", " & _
                        IIf(FlowId = 0, "NULL", FlowId) & ", " & _
                        GetQuote(Attachment) & ", " & _
                        AttachSize.ToString(Globalization.CultureInfo.InvariantCulture) & "," & _
                        GetQuote(Extension) & "," & _
                        AttachedBy & "," & _
                        GetQuote(AttachedOn) & "," & _
                        GetQuote(AttachedFileName) & "," & _
                        AttachOrder & "," & _
                        GetQuote(Remarks) & "," & _
                        GetQuote(FolderName) & "," & _
                        IsUploadedByAutoDCR & "," & _
                        GetQuote(VirtualPath) & "," & _
                        PrevAttachId & "," & _
                        GetQuote(CMSPath) & "," & _
                        Version & "," & _
                        DocCategory & ") "

        AddData(sSQL, "Message_Flow_Attachments", "DataSource")

    End Sub

    ''' <summary>
    ''' Changes only FolderName for the given id and ignores this instance's FolderName field. An
    ''' exception is logged and swallowed, so the caller receives no signal of failure.
    ''' </summary>
    Public Sub Update(ByVal piAttachID As Integer, ByVal psFolderName As String)
        Try
            BeginTrans("DataSource")
            Dim sSQL As String
            sSQL = "UPDATE Message_Flow_Attachments " & _
                   "SET "
            sSQL = sSQL & " FolderName = " & GetQuote(psFolderName)

            sSQL = sSQL & " WHERE AttachID = " & piAttachID
            UpdateData(sSQL, "DataSource")
            CommitTrans(True, "DataSource")
        Catch ex As Exception
            RollBackTrans(True, "DataSource")
            ErrorLog(Today, "CSMsgFlow", "Attachment", "Update", ex.Message)
        Finally
        End Try
    End Sub
    ''' <summary>
    ''' isnull turns the empty case into 0, so a message with no attachments returns 0 rather than
    ''' DBNull. When an extension is given, both sides are upper-cased, so "pdf" matches a stored
    ''' "PDF".
    ''' </summary>
    Public Shared Function GetMaxAttachID(ByVal piMsgID As Long, Optional ByVal psExtensionType As String = "")
        Dim ssql As String = "SELECT isnull(MAX(AttachID),0) as AttachID FROM Message_Flow_Attachments WHERE MsgID = " & piMsgID
        If Trim(psExtensionType) <> "" Then
            ssql = ssql & " And Upper(Extension) = " & UCase(GetQuote(psExtensionType))
        End If
        Dim dsAttachID As DataSet = GetData(ssql, , , "DataSource")

        Return dsAttachID.Tables(0).Rows(0).Item("AttachID")
    End Function

    ''' <summary>
    ''' Writes to Message_Flow, not the attachments table. The row must match both FlowID and MsgID,
    ''' so a mismatched pair updates nothing.
    ''' </summary>
    Public Sub UpdaterevFlowId(ByVal piFlowID As Integer, ByVal piMsgID As Integer, ByVal piPrevFlowId As Integer)
        Try
            BeginTrans("DataSource")
            Dim sSQL As String
            sSQL = "UPDATE Message_Flow " & _
                   "SET "
            sSQL = sSQL & " PrevFlowId = " & piPrevFlowId

            sSQL = sSQL & " WHERE FlowID = " & piFlowID & " And MsgID=" & piMsgID
            UpdateData(sSQL, "DataSource")
            CommitTrans(True, "DataSource")
        Catch ex As Exception
            RollBackTrans(True, "DataSource")
            ErrorLog(Today, "CSMsgFlow", "Attachment", "UpdaterevFlowId", ex.Message)
        Finally
        End Try
        
    End Sub

    ''' <summary>
    ''' Removes a single row by id inside its own transaction. Errors are logged and not rethrown.
    ''' </summary>
    Public Function DeleteAttachmentByAttachId(ByVal piAttachID As Integer)
        Try
            BeginTrans("DataSource")
            Dim sSQL As String
            sSQL = "DELETE FROM Message_Flow_Attachments WHERE AttachID = " & piAttachID

            DeleteData(sSQL, "DataSource")

            CommitTrans(True, "DataSource")
        Catch ex As Exception
            RollBackTrans(True, "DataSource")
            ErrorLog(Today, "CSMsgFlow", "Attachment", "DeleteAttachmentByAttachId", ex.Message)
        End Try
        
    End Function

    ''' <summary>
    ''' Same begin, update, commit and rollback pattern as Update, applied to the
    ''' IsUploadedByAutoDCR column.
    ''' </summary>
    Public Sub UpdateUploadedByAutoDCRFlag(ByVal piAttachID As Integer, ByVal UploadedByAutoDCR As Short)
        Try
            BeginTrans("DataSource")
            Dim sSQL As String
            sSQL = "UPDATE Message_Flow_Attachments " & _
                   "SET "
            sSQL = sSQL & " IsUploadedByAutoDCR = " & UploadedByAutoDCR

            sSQL = sSQL & " WHERE AttachID = " & piAttachID
            UpdateData(sSQL, "DataSource")
            CommitTrans(True, "DataSource")
        Catch ex As Exception
            RollBackTrans(True, "DataSource")
            ErrorLog(Today, "CSMsgFlow", "Attachment", "Update", ex.Message)
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Counts only rows whose FolderName differs from a single space. Rows with a NULL FolderName
    ''' are excluded as well, because &lt;&gt; against NULL is never true in SQL.
    ''' </summary>
    Public Shared Function GetAttachmentCount(ByVal piMsgID As Long)
        Dim ssql As String = "SELECT Count(*) as TotalAttachment FROM Message_Flow_Attachments WHERE MsgID = " & piMsgID & " And FolderName<>' ' "

        Dim dsAttachID As DataSet = GetData(ssql, , , "DataSource")

        Return dsAttachID.Tables(0).Rows(0).Item("TotalAttachment")
    End Function

    ''' <summary>
    ''' Counts every attachment of the message, with no FolderName condition, so it is never smaller
    ''' than GetAttachmentCount.
    ''' </summary>
    Public Shared Function GetAllAttachmentCount(ByVal piMsgID As Long)
        Dim ssql As String = "SELECT Count(*) as TotalAttachment FROM Message_Flow_Attachments WHERE MsgID = " & piMsgID

        Dim dsAttachID As DataSet = GetData(ssql, , , "DataSource")

        Return dsAttachID.Tables(0).Rows(0).Item("TotalAttachment")
    End Function

    Public Sub UpdateAttachOrder(ByVal piAttachID As Integer, ByVal piAttachOrder As Integer)
        Try
            BeginTrans("DataSource")
            Dim sSQL As String
            sSQL = "UPDATE Message_Flow_Attachments " & _
                   "SET "
            sSQL = sSQL & " AttachOrder = " & GetQuote(piAttachOrder)

            sSQL = sSQL & " WHERE AttachID = " & piAttachID
            UpdateData(sSQL, "DataSource")
            CommitTrans(True, "DataSource")
        Catch ex As Exception
            RollBackTrans(True, "DataSource")
            ErrorLog(Today, "CSMsgFlow", "Attachment", "UpdateAttachOrder", ex.Message)
        Finally
        End Try
        
    End Sub
    ''' <summary>
    ''' True when at least one attachment of the message carries the given flag value. For example,
    ''' a count of 2 gives True and a count of 0 gives False.
    ''' </summary>
    Public Function CheckUploadedByAutoDCR(ByVal piMsgID As Long, ByVal UploadedByAutoDCR As Short) As Boolean
        Dim Totalcount As Integer
        Dim bReturn As Boolean
        bReturn = False
        Dim ssql As String = "SELECT Count(*) as TotalAttachment FROM Message_Flow_Attachments WHERE IsUploadedByAutoDCR = " & UploadedByAutoDCR & " And MsgID=" & piMsgID

        Dim dsAttachID As DataSet = GetData(ssql, , , "DataSource")

        Totalcount = dsAttachID.Tables(0).Rows(0).Item("TotalAttachment")

        If Totalcount > 0 Then
            bReturn = True
        Else
            bReturn = False
        End If

        Return bReturn
    End Function

    Public Sub UpdateVitualPath(ByVal piAttachID As Integer, ByVal psVirtualPath As String)
        Try
            BeginTrans("DataSource")
            Dim sSQL As String
            sSQL = "UPDATE Message_Flow_Attachments " & _
                   "SET "
            sSQL = sSQL & " VirtualPath = " & GetQuote(psVirtualPath)

            sSQL = sSQL & " WHERE AttachID = " & piAttachID
            UpdateData(sSQL, "DataSource")
            CommitTrans(True, "DataSource")
        Catch ex As Exception
            RollBackTrans(True, "DataSource")
            ErrorLog(Today, "CSMsgFlow", "Attachment", "UpdateVitualPath", ex.Message)
        Finally

        End Try
    End Sub

    Public Sub UpdateCMSPath(ByVal piAttachID As Integer, ByVal psCMSPath As String)
        Try
            BeginTrans("DataSource")
            Dim sSQL As String
            sSQL = "UPDATE Message_Flow_Attachments " & _
                   "SET "
            sSQL = sSQL & " CMSPath = " & GetQuote(psCMSPath)

            sSQL = sSQL & " WHERE AttachID = " & piAttachID
            UpdateData(sSQL, "DataSource")
            CommitTrans(True, "DataSource")
        Catch ex As Exception
            RollBackTrans(True, "DataSource")
            ErrorLog(Today, "CSMsgFlow", "Attachment", "UpdateCMSPath", ex.Message)
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Takes no new text: it writes this instance's Remarks field, so that field must be set before
    ''' the call.
    ''' </summary>
    Public Sub UpdateRemarks(ByVal piAttachID As Integer)
        Try
            BeginTrans("DataSource")
            Dim sSQL As String
            sSQL = "UPDATE Message_Flow_Attachments " & _
                   "SET "
            sSQL = sSQL & " Remarks = " & GetQuote(Remarks)

            sSQL = sSQL & " WHERE AttachID = " & piAttachID
            UpdateData(sSQL, "DataSource")
            CommitTrans(True, "DataSource")
        Catch ex As Exception
            RollBackTrans(True, "DataSource")
            ErrorLog(Today, "CSMsgFlow", "Attachment", "UpdateRemarks", ex.Message)
        Finally

        End Try
    End Sub

    Public Sub UpdateDocCategory(ByVal piAttachID As Integer, ByVal penDocCategory As enDocCategory)
        Try
            BeginTrans("DataSource")
            Dim sSQL As String
            sSQL = "UPDATE Message_Flow_Attachments " & _
                   "SET "
            ' For an Integer-based enum, GetHashCode yields the underlying value, so Suggested is
            ' written as 3.
            sSQL = sSQL & " DocCategory = " & penDocCategory.GetHashCode

            sSQL = sSQL & " WHERE AttachID = " & piAttachID
            UpdateData(sSQL, "DataSource")
            CommitTrans(True, "DataSource")
        Catch ex As Exception
            RollBackTrans(True, "DataSource")
            ErrorLog(Today, "CSMsgFlow", "Attachment", "UpdateRemarks", ex.Message)
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' The select list leaves out AttachID itself, so the table holds one row or none for the given
    ''' id. If an exception is logged, the function ends without a Return and yields Nothing.
    ''' </summary>
    Public Function GetDetailsByAtatchedId(ByVal piAttachID As Integer) As DataSet
        Dim sSQL As String
        Dim dsReturn As DataSet
        Try
            sSQL = " Select MsgId,FlowId,Attachment,AttachSize,Extension, " & _
                    "AttachedBy, AttachedOn, AttachedFileName,AttachOrder,Remarks, FolderName, " & _
                    " IsUploadedByAutoDCR, VirtualPath,PrevAttachId, CMSPath,Version,DocCategory From Message_Flow_Attachments " & _
                    " Where AttachID=" & piAttachID

            dsReturn = GetData(sSQL, , , "DataSource")
            Return dsReturn
        Catch ex As Exception
            ErrorLog(Today, "CSMsgFlow", "Attachment", "GetDetailsByAtatchedId", ex.Message)
        End Try

    End Function
End Structure
