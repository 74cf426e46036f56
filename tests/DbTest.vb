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

    Protected Shared Function Count(ByVal psTable As String, ByVal psWhere As String, ByVal ParamArray pvValues() As Object) As Integer
        Return CInt(Sql("SELECT count(*) FROM " & psTable & " WHERE " & psWhere, pvValues).Rows(0)(0))
    End Function

    ''' <summary>
    ''' A document message of class 6, subclass 1, made as a caller makes one.
    ''' </summary>
    Protected Shared Function NewDocument(ByVal psSubject As String, Optional ByVal pbtType As Byte = 3) As VMsgDocument
        Dim loDoc As New VMsgDocument With {.Subject = psSubject, .MsgBody = "Body of " & psSubject}
        loDoc.CreateDocumentByType(pbtType, 0)
        Assert.Null(loDoc.VErr)
        Return loDoc
    End Function
End Class
