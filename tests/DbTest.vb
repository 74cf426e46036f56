<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test starts on empty tables of the PostgreSQL that stubs/with-postgres.sh started, with
''' no transaction open. All tests share the library's one connection, so they run in sequence.
''' </summary>
Public MustInherit Class DbTest
    Protected Sub New()
        clsMsgCommon.RollBackTransaction(True)
        Sql("DO $$ BEGIN EXECUTE (SELECT 'TRUNCATE ' || string_agg(format('%I.%I', schemaname, tablename), ', ') " &
            "|| ' RESTART IDENTITY' FROM pg_tables WHERE schemaname = 'dbo'); END $$")
    End Sub

    ''' <summary>
    ''' Runs psSql with pvValues as @p0, @p1 …; the rows it returns, if any.
    ''' </summary>
    Protected Shared Function Sql(ByVal psSql As String, ByVal ParamArray pvValues() As Object) As DataTable
        Dim loParams As New Dictionary(Of String, Object)
        For i As Integer = 0 To pvValues.Length - 1
            loParams("p" & i) = pvValues(i)
        Next
        Dim loSet As DataSet = clsDataAccessFunctions.GetData(psSql, "", loParams)
        Return If(loSet.Tables.Count = 0, Nothing, loSet.Tables(0))
    End Function

    ''' <summary>
    ''' The message ids of a list, each once, in ascending order.
    ''' </summary>
    Protected Shared Function MsgIds(ByVal poTable As DataTable) As Integer()
        Return poTable.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("MsgId"))).Distinct().OrderBy(Function(i) i).ToArray()
    End Function

    Protected Shared Function Count(ByVal psTable As String, ByVal psWhere As String, ByVal ParamArray pvValues() As Object) As Integer
        Return CInt(Sql("SELECT count(*) FROM " & psTable & " WHERE " & psWhere, pvValues).Rows(0)(0))
    End Function

    ''' <summary>
    ''' A document message of class 6, subclass 1, made as a caller makes one, with piFlows new
    ''' flows and the attachments given.
    ''' </summary>
    Protected Shared Function NewDocument(ByVal psSubject As String, ByVal piFlows As Integer,
                                          ByVal ParamArray poAttachments() As Attachment) As VMsgDocument
        Dim loDoc As New VMsgDocument With {.Subject = psSubject, .MsgBody = "Body of " & psSubject, .Remarks = "Remarks on " & psSubject}
        For i As Integer = 1 To piFlows
            loDoc.MessageFlows.Add(New CSWorkFlow.VMsgFlow)
        Next
        loDoc.Attachments.AddRange(poAttachments)
        loDoc.CreateDocumentByType(clsMsgCommon.MsgType.Document, 0)
        Assert.Null(loDoc.VErr)
        Return loDoc
    End Function

    Protected Shared Function NewAttachment(ByVal psName As String, ByVal piOrder As Short, Optional ByVal psFolder As String = "docs") As Attachment
        Return New Attachment With {.Attachment = "files/" & psName, .AttachedFileName = psName, .AttachSize = 100 * piOrder,
                                    .Extension = IO.Path.GetExtension(psName).TrimStart("."c), .AttachOrder = piOrder,
                                    .AttachedOn = #1/1/2024#.AddMinutes(piOrder), .FolderName = psFolder, .Remarks = ""}
    End Function

    Protected Shared Sub AddTarget(ByVal piMsgId As Integer, ByVal piFlowId As Integer, ByVal piTargetId As Integer,
                                   ByVal piPostId As Integer, ByVal piResponderActive As Integer)
        Sql("INSERT INTO Message_Flow_Target(MsgId, FlowId, TargetClsId, TargetSubClsId, TargetId, TargetPostID, ResponderActive) " &
            "VALUES (@p0, @p1, 4, 1, @p2, @p3, @p4)", piMsgId, piFlowId, piTargetId, piPostId, piResponderActive)
    End Sub
End Class
