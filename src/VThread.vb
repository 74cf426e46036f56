' Maps one row of Message_Thread to an object and back, building SQL strings for the shared
' AddData, GetData, UpdateData and DeleteData helpers. A thread is either loaded with
' GetThreadById or inserted with CreateThread, which stores the key it gets back in LeafID; every
' later query uses that LeafID as ThreadId. StartMessage and Messages are read lazily on first
' access and then cached in their backing fields. Updates write only the columns whose Changed
' flag the caller has set, and Delete removes the thread's messages before the thread row. Option
' Strict Off lets DataRow values be assigned straight to typed fields.
Option Strict Off
Imports System.Text
Imports RALNETEC.DataAccess.clsFunctions
Imports RALNETEC.DataAccess.clsDataAccessFunctions
Imports System.DateTime
Public Class VThread
    ''' <summary>
    ''' ClassID and SubClassID are fixed by the constructor. TypeID and SubTypeID are only filled
    ''' when a row is loaded, because CreateThread takes the type and subtype as arguments.
    ''' </summary>
    Private mbtClassId As Byte
    Private mbtSubClassID As Byte
    Private mbtTypeID As Byte
    Private mbtSubTypeID As Byte
    Private miLeafID As Integer
     Public StartDate As DateTime
    ''' <summary>
    ''' SubjectChanged, ResolvedChanged and StartMessageChanged decide which columns
    ''' UpdateWithNoTransaction writes. Assigning Subject, Resolved or StartMessage does not set
    ''' them, so the caller must set them.
    ''' </summary>
    Public SubjectChanged As Boolean
    Public Subject As String
    Private mMessages As Collection
    Public ResolvedChanged As Boolean
    Public Resolved As Boolean
    Public StartMessageChanged As Boolean
    Private mStartMessage As Message
    ''' <summary>
    ''' Holds the code and text recorded by SetErrorMsg. It is created in the constructor so
    ''' SetErrorMsg can write to it at any time.
    ''' </summary>
    Public VErr As CoServer.vError


    ''' <summary>
    ''' Only delegates to CreateWithNoTransaction; no transaction is started in this class.
    ''' </summary>
    Public Sub CreateThread(ByVal piThreadType As Integer, ByVal piThreadSubType As Integer)
        CreateWithNoTransaction(piThreadType, piThreadSubType)
    End Sub


    ''' <summary>
    ''' The column list is followed by ClassID, SubClassID and the two arguments, then the four
    ''' values held in sValues. Value order must therefore match the column order. StartMessage must
    ''' be assigned first: while LeafID is still 0 the getter loads nothing, and reading LeafID of a
    ''' missing message sends control to the error path.
    ''' </summary>
    Protected Sub CreateWithNoTransaction(ByVal piThreadType As Integer, ByVal piThreadSubType As Integer)
        Try
            Dim sColumns As New StringBuilder
            Dim sValues As New StringBuilder
            sColumns.Append("INSERT INTO Message_Thread(")
            sColumns.Append(" ThreadClsId, ThreadSubClsId, ThreadTypId, ThreadSubTypId, ")
            sColumns.Append("StartDate, Subject, Resolved, StartMsgId ")
            sColumns.Append(") ")
            sColumns.Append("VALUES(")
            sValues.Append(GetQuote(StartDate)).Append(", ")
            sValues.Append(GetQuote(Subject)).Append(", ")
            sValues.Append(clsMsgCommon.GetBoolVal(Resolved)).Append(", ")
            sValues.Append(StartMessage.LeafID).Append(")")
            sColumns.Append(ClassID).Append(", ").Append(SubClassID).Append(", ").Append(piThreadType).Append(", ").Append(piThreadSubType).Append(", ").Append(sValues.ToString)
            ' The value returned by AddData becomes LeafID, which every later query of this object
            ' uses as ThreadId.
            LeafID = AddData(sColumns.ToString, "Message_Thread")
        Catch ex As Exception
            ' LeafID is reset so the object still counts as unsaved, then error 6039 is raised to
            ' the caller.
            LeafID = 0
            Err.Raise(6039)
        End Try
    End Sub


    Public Sub Delete()
        DeleteWithNoTransaction()
    End Sub

    ''' <summary>
    ''' Failures are not thrown here; they are recorded in VErr with code 6040, so callers must
    ''' check VErr.Code afterwards.
    ''' </summary>
    Public Sub DeleteWithNoTransaction()
        Try
            Dim lMessage As Message
            Dim lsSql As String

            ' Clearing the cache makes the Messages getter re-read this thread's messages from the
            ' database. The loop therefore deletes the stored messages, not whatever was held in
            ' memory.
            Messages = Nothing
            For Each lMessage In Messages
                lMessage.Delete()
            Next
            lsSql = "DELETE FROM Message_Thread WHERE ThreadId = " & LeafID
            DeleteData(lsSql)
        Catch ex As Exception
            SetErrorMsg(6040)
        End Try
    End Sub

    Public Sub Update()
        UpdateWithNoTransaction()
    End Sub

    ''' <summary>
    ''' Each changed column is appended with a trailing ", ", and the statement runs only if at
    ''' least one column was added. For example, with only SubjectChanged set and LeafID 5, the SQL
    ''' becomes "UPDATE Message_Thread SET Subject = 'x'," then loses its final comma and gains "
    ''' WHERE ThreadId = 5". With no flag set, nothing is sent.
    ''' </summary>
    Public Sub UpdateWithNoTransaction()
        Try
            Dim lsSql As String

            lsSql = "UPDATE Message_Thread SET "
            If SubjectChanged Then
                lsSql = lsSql & "Subject = " & GetQuote(Subject) & ", "
            End If

            If ResolvedChanged Then
                lsSql = lsSql & "Resolved=" & clsMsgCommon.GetBoolVal(Resolved) & ", "
                ' A change to Resolved is copied at once to every Message row of the thread,
                ' before the thread row itself is updated.
                Dim strUpdateQuery As String = "UPDATE Message SET Resolved = " & clsMsgCommon.GetBoolVal(Resolved) & " WHERE  ThreadId = " & LeafID
                UpdateData(strUpdateQuery)

            End If

            If StartMessageChanged Then
                lsSql = lsSql & " StartMsgId = " & StartMessage.LeafID & ", "
            End If

            ' Trim drops the trailing space so that the last appended comma becomes the final
            ' character.
            lsSql = Trim(lsSql)

            If Right(lsSql, 1) = "," Then
                lsSql = Left(lsSql, Len(lsSql) - 1)

                lsSql = lsSql & " WHERE ThreadId = " & LeafID
                UpdateData(lsSql)
            End If
        Catch ex As Exception
            ' Re-raises the error with the number of the caught exception.
            Err.Raise(Err.Number)
        End Try
    End Sub

    ''' <summary>
    ''' Fills and returns a new VThread rather than this instance. It returns Nothing when no row
    ''' has that ThreadId.
    ''' </summary>
    Public Function GetThreadById(ByVal pId As Long) As VThread

        Dim lrsMessage As DataTable
        Dim lsSql As String

        lsSql = IniSql
        lsSql = lsSql & " FROM Message_Thread "
        lsSql = lsSql & " WHERE ThreadId = " & pId

        lrsMessage = GetData(lsSql).Tables(0)
        With lrsMessage
            If .Rows.Count <> 0 Then
                GetThreadById = New VThread
                IniThread(GetThreadById, lrsMessage.Rows(0))
            End If
        End With

    End Function

    Public Property StartMessage() As Message
        Get
            Dim lsSql As String
            Dim lrsMessage As DataTable
            Dim llngStartMsgId As Long
            Dim lmsg As Message

            ' The start message is looked up only once. An unsaved thread (LeafID 0) returns
            ' Nothing, and the first result is cached for later reads.
            If mStartMessage Is Nothing Then

                If LeafID = 0 Then
                    Exit Property
                End If
                lsSql = "SELECT StartMsgId FROM  " & _
                        "Message_Thread " & _
                        " WHERE ThreadId = " & LeafID

                lrsMessage = GetData(lsSql).Tables(0)
                With lrsMessage
                    If .Rows.Count <> 0 Then
                        llngStartMsgId = lrsMessage.Rows(0)("StartMsgId")
                        lmsg = New Message
                        mStartMessage = lmsg.GetMessageById(llngStartMsgId)
                    End If
                End With
            End If

            StartMessage = mStartMessage
        End Get
        Set(ByVal Value As Message)
            mStartMessage = Value
        End Set
    End Property


    Public Property Messages() As Collection
        Get
            Dim lMessage As Message

            ' An unsaved thread gets an empty Collection. A saved one loads its messages by
            ' ThreadId, and the result is cached until Messages is set again.
            If mMessages Is Nothing Then
                If LeafID = 0 Then
                    mMessages = New Collection
                Else
                    lMessage = New Message
                    mMessages = lMessage.GetMessageObjects("ThreadId = " & LeafID)
                    For Each lMessage In mMessages
                        ' Gives each loaded message a back-reference to this thread object.
                        lMessage.Thread = Me
                    Next
                End If
            End If
            Messages = mMessages
        End Get

        Set(ByVal Value As Collection)
            mMessages = Value
        End Set

    End Property

    Private Property ClassID() As Byte

        Get
            ClassID = mbtClassId

        End Get
        Set(ByVal Value As Byte)
            mbtClassId = Value

        End Set
    End Property

    Private Property SubClassID() As Byte
        Get
            SubClassID = mbtSubClassID
        End Get
        Set(ByVal Value As Byte)
            mbtSubClassID = Value
        End Set
    End Property

    Public Property TypeID() As Byte

        Get
            TypeID = mbtTypeID
        End Get

        Set(ByVal Value As Byte)
            mbtTypeID = Value
        End Set
    End Property

    Public Property SubTypeID() As Byte

        Get
            SubTypeID = mbtSubTypeID
        End Get

        Set(ByVal Value As Byte)
            mbtSubTypeID = Value
        End Set
    End Property

    Public Property LeafID() As Integer

        Get
            LeafID = miLeafID
        End Get

        Set(ByVal Value As Integer)
            miLeafID = Value
        End Set

    End Property


    ''' <summary>
    ''' With On Error Resume Next, a column that cannot be converted, such as a null Subject, is
    ''' skipped. That property then keeps its default and the remaining columns are still copied.
    ''' </summary>
    Private Sub IniThread(ByVal Thrd As VThread, ByVal ayRow As DataRow)

        On Error Resume Next

        Thrd.ClassID = ayRow("ThreadClsId")
        Thrd.SubClassID = ayRow("ThreadSubClsId")
        Thrd.TypeID = ayRow("ThreadTypId")
        Thrd.SubTypeID = ayRow("ThreadSubTypId")
        Thrd.LeafID = ayRow("ThreadId")
        Thrd.StartDate = ayRow("StartDate")
        Thrd.Subject = ayRow("Subject")
        Thrd.Resolved = ayRow("Resolved")
    End Sub

    ''' <summary>
    ''' Callers append FROM and WHERE to this list. The column names must match those read in
    ''' IniThread.
    ''' </summary>
    Private ReadOnly Property IniSql() As String
        Get
            Return "SELECT ThreadClsId , " & _
                      "ThreadSubClsId, ThreadTypId,  ThreadSubTypId, " & _
                      "ThreadID,  StartDate, Subject, Resolved "
        End Get
    End Property

    ''' <summary>
    ''' Clears VErr, then fills it with the given code and the text that GetErrorMessage returns for
    ''' that code.
    ''' </summary>
    Public Function SetErrorMsg(ByVal plID As Long)

        VErr.Code = 0
        VErr.Description = ""
        Dim lsMsg As String = ""

        lsMsg = GetErrorMessage(plID)

        VErr.Code = plID
        VErr.Description = lsMsg

    End Function

    ''' <summary>
    ''' Sets Resolved and LastModified, using the database's GetDate(), on every Message row of this
    ''' thread. It does not change Message_Thread or the Resolved field of this object.
    ''' </summary>
    Public Function SetResolved(ByVal pbIsResolved As Boolean)
        Dim lsSql As String
        lsSql = "Update Message Set Resolved = " & clsMsgCommon.GetBoolVal(pbIsResolved) & vbCrLf & _
        ", LastModified = GetDate()" & vbCrLf & _
        "Where ThreadId = " & LeafID & vbCrLf

        UpdateData(lsSql)
    End Function


    ''' <summary>
    ''' These class and subclass values are what CreateWithNoTransaction writes as ThreadClsId and
    ''' ThreadSubClsId.
    ''' </summary>
    Public Sub New()
        VErr = New CoServer.vError
        ClassID = 6
        SubClassID = 2
    End Sub

End Class
